' Reinterprets the bits of a 32-bit value as signed or unsigned without range checks. It writes
' one field of an explicit-layout struct and reads the other at the same offset, so &HFFFFFFFF
' becomes -1 and &H80000000 becomes Int32.MinValue.
Imports System.Runtime.InteropServices

Module SignConversionExtensions32

    <Extension()>
    Public Function ToSigned(ByVal n As UInt32) As Int32
        Dim conv As New Union
        conv.UInt32 = n
        Return conv.Int32
    End Function

    <Extension()>
    Public Function ToUnsigned(ByVal n As Int32) As UInt32
        Dim conv As New Union
        conv.Int32 = n
        Return conv.UInt32
    End Function

    <StructLayout(LayoutKind.Explicit)> _
    Private Structure Union
        <FieldOffset(0)> _
        Public Int32 As Int32

        <FieldOffset(0)> _
        Public UInt32 As UInt32
    End Structure

End Module
