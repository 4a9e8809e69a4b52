' Reinterprets the bits of a 16-bit value as signed or unsigned without range checks. It writes
' one field of an explicit-layout struct and reads the other, which shares offset 0, so &HFFFF
' becomes -1 and -1 becomes &HFFFF.
Imports System.Runtime.InteropServices

Module SignConversionExtensions16

    <Extension()>
    Public Function ToSigned(ByVal n As UInt16) As Int16
        Dim conv As New Union
        conv.UInt16 = n
        Return conv.Int16
    End Function

    <Extension()>
    Public Function ToUnsigned(ByVal n As Int16) As UInt16
        Dim conv As New Union
        conv.Int16 = n
        Return conv.UInt16
    End Function

    <StructLayout(LayoutKind.Explicit)> _
    Private Structure Union
        <FieldOffset(0)> _
        Public Int16 As Int16

        <FieldOffset(0)> _
        Public UInt16 As UInt16
    End Structure

End Module
