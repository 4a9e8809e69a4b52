''' <summary>
''' Decodes a sensor payload into an array of ClsDataPalSenseElement objects. The payload is a count
''' byte followed by variable-length elements, each a four-byte header plus data. parseByteArray
''' walks the buffer with one running index and builds each element's typed Data array from the type
''' bits of its format byte. It sets the stored flag only if the whole walk finishes without an
''' exception. The byte-array constructor runs that parse and throws when it fails, and the default
''' indexer then picks elements by sensor code.
''' </summary>
Public Class ClsDataPayloadPalSensors
    Implements ITweDataPayload
    Private _bStored As Boolean
    Private _aElements As ClsDataPalSenseElement()

    Public Property Elements As ClsDataPalSenseElement()
        Set(value As ClsDataPalSenseElement())
            _aElements = value
        End Set
        Get
            Return _aElements
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh list on every call holding each element whose SensorCode equals snscd, in
    ''' array order; with no match the list is empty, and several elements sharing a code are all
    ''' returned.
    ''' </summary>
    Default Public ReadOnly Property SensorCode(ByVal snscd As UInt32) As List(Of ClsDataPalSenseElement)
        Get
            Dim rlt As New List(Of ClsDataPalSenseElement)

            For Each elem As ClsDataPalSenseElement In _aElements
                If elem.SensorCode = snscd Then
                    rlt.Add(elem)
                End If
            Next

            Return rlt
        End Get
    End Property

    ReadOnly Property IsStored() As Boolean
        Get
            Return _bStored
        End Get
    End Property

    Public Function toByteArray() As Byte() Implements ITweDataPayload.toByteArray

        Return Nothing
    End Function

    ''' <summary>
    ''' Layout: a count byte, then for each element a 4-byte header (format, sensor code, extra
    ''' byte, data length) followed by that many data bytes. In the format byte, bit 7 marks an
    ''' error with its code in bits 0..6, bit 4 marks the extra byte valid, and bits 0..2 select the
    ''' data type.
    ''' </summary>
    Public Function parseByteArray(ByRef b() As Byte) As Boolean Implements ITweDataPayload.parseByteArray

        ' The count byte fixes the array size: a count of 3 gives Elements(0..2).
        Dim iLen As Byte = b(0)
        ReDim Elements(iLen - 1)
        Try
            ' idx starts just after the count byte and is the read cursor carried across all
            ' elements.
            Dim idx As Integer = 1

            For i As Integer = 0 To iLen - 1
                Dim elem As New ClsDataPalSenseElement
                Dim fmt As Byte = b(idx)
                elem.SensorCode = b(idx + 1)
                ' Ex stays Nothing unless format bit 4 is set; the third header byte is read only
                ' then, but the +4 below skips it either way.
                elem.Ex = Nothing

                If (fmt And &H10) Then
                    elem.Ex = b(idx + 2)
                End If

                Dim dlen As Byte = b(idx + 3)

                idx = idx + 4

                ' An error element gets no Data; its code is the low seven bits of the format
                ' byte, so &H85 gives ErrorCode 5.
                If (fmt And &H80) Then  'Error data
                    elem.IsError = True
                    elem.ErrorCode = (fmt And &H7F)
                Else
                    elem.IsError = False
                    Dim datalen As Byte
                    Select Case fmt And &H7
                        Case ClsDataPalSenseElement.E_DATA_TYPE.Byte_U
                            ' Arrays are declared by upper bound, so dlen - 1 yields exactly dlen
                            ' one-byte entries.
                            datalen = CByte(dlen - 1)
                            elem.Data = New Byte(datalen) {}
                            For j As Integer = 0 To datalen
                                elem.Data(j) = b(idx + j)
                            Next
                        Case ClsDataPalSenseElement.E_DATA_TYPE.Byte_S
                            datalen = CByte(dlen - 1)
                            elem.Data = New SByte(datalen) {}
                            For j As Integer = 0 To datalen
                                ' Bytes of &H80 and above become negative, e.g. &HFE becomes -2.
                                elem.Data(j) = If(b(idx + j) < &H80, b(idx + j), b(idx + j) - &H100)
                            Next
                        Case ClsDataPalSenseElement.E_DATA_TYPE.Word_U
                            ' dlen counts bytes, so dlen / 2 - 1 is the upper bound of the word
                            ' array: dlen 4 gives two big-endian words read at idx and idx + 2.
                            datalen = CByte(dlen / 2 - 1)
                            elem.Data = New UInt16(datalen) {}
                            For j As Integer = 0 To datalen
                                elem.Data(j) = get_BE_WORD(b, idx + j * 2)
                            Next
                        Case ClsDataPalSenseElement.E_DATA_TYPE.Word_S
                            datalen = CByte(dlen / 2 - 1)
                            elem.Data = New Int16(datalen) {}
                            For j As Integer = 0 To datalen
                                Dim tmp As UInt16 = get_BE_WORD(b, idx + j * 2)
                                elem.Data(j) = tmp.ToSigned
                            Next
                        Case ClsDataPalSenseElement.E_DATA_TYPE.DWord_U
                            ' Same scheme with four bytes per value: dlen 8 gives upper bound 1,
                            ' reading at idx and idx + 4.
                            datalen = CByte(dlen / 4 - 1)
                            elem.Data = New UInt32(datalen) {}
                            For j As Integer = 0 To datalen
                                elem.Data(j) = get_BE_DWORD(b, idx + j * 4)
                            Next
                        Case ClsDataPalSenseElement.E_DATA_TYPE.DWord_S
                            datalen = CByte(dlen / 4 - 1)
                            elem.Data = New Int32(datalen) {}
                            For j As Integer = 0 To datalen
                                Dim tmp As UInt32 = get_BE_DWORD(b, idx + j * 4)
                                elem.Data(j) = tmp.ToSigned
                            Next

                        Case ClsDataPalSenseElement.E_DATA_TYPE.Hex
                            datalen = CByte(dlen - 1)
                            elem.Data = New Byte(datalen) {}
                            For j As Integer = 0 To datalen
                                elem.Data(j) = b(idx + j)
                            Next
                    End Select

                End If

                Elements(i) = elem

                ' The cursor moves by dlen whatever the type, so error elements and type codes
                ' with no Case still skip their data bytes.
                idx += dlen
            Next

            _bStored = True
            parseByteArray = True

        Catch ex As Exception

            _bStored = False
            parseByteArray = False
        End Try
    End Function

    Public Function getCmdId() As Byte Implements ITweDataPayload.getCmdId
        Return &HFF
    End Function


    Public Sub New() 'Constructor for Parse
        clearData()
    End Sub

    ''' <summary>
    ''' Parses at once and throws a plain Exception on failure, so an instance built this way always
    ''' holds parsed data.
    ''' </summary>
    Public Sub New(ByRef _b() As Byte)
        parseByteArray(_b)
        If Not IsStored Then
            Throw New Exception
        End If
    End Sub

    Private Sub clearData()
        _bStored = False

    End Sub
End Class
