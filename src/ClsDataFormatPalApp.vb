''' <summary>
''' Tells a frame's format and holds its payload. A standard-application frame is the logical
''' device ID and the command &amp;H80 or &amp;H81, then the payload. Any other frame is a PAL
''' frame: 14 header bytes (relay serial number, LQI, sequence number, sender serial number,
''' sender logical ID, sensor type, PAL board ID), then the sensor data.
''' </summary>
Public Class ClsDataFormatPalApp
    Implements ITweDataFormat

    Private _byFormatType As Byte
    Private _objPayload As ITweDataPayload
    Private _abyHeader() As Byte

    Public Function toByteArray() As Byte() Implements ITweDataFormat.toByteArray
        ' The PAL payload gives Nothing, and so does the format then.
        Dim p() As Byte = _objPayload.toByteArray()
        If IsNothing(p) Then Return Nothing

        Dim b(_abyHeader.Length + p.Length - 1) As Byte
        _abyHeader.CopyTo(b, 0)
        p.CopyTo(b, _abyHeader.Length)
        Return b
    End Function

    Public Function parseByteArray(ByRef b() As Byte) As Boolean Implements ITweDataFormat.parseByteArray
        Try
            If b(1) = ClsDataPayloadStdApp_0x80._BY_PKT_ID Or b(1) = ClsDataPayloadStdApp_0x81._BY_PKT_ID Then
                ReDim _abyHeader(1)
                _byFormatType = twePayloadFmtTypeSimple
            Else
                ReDim _abyHeader(13)
                _byFormatType = twePayloadFmtTypePal
            End If
            Array.Copy(b, _abyHeader, _abyHeader.Length)

            Dim payload(b.Length - _abyHeader.Length - 1) As Byte
            Array.Copy(b, _abyHeader.Length, payload, 0, payload.Length)

            If _byFormatType = twePayloadFmtTypeSimple Then
                _objPayload = genDataPayloadStdApp(payload, b(1))
            Else
                _objPayload = genDataPayloadPAL(payload)
            End If
        Catch ex As Exception
            ' A frame too short for its header, or a PAL payload that rejects its bytes.
            _objPayload = Nothing
        End Try

        Return Not IsNothing(_objPayload)
    End Function

    Public ReadOnly Property byFormatType As Byte Implements ITweDataFormat.byFormatType
        Get
            Return _byFormatType
        End Get
    End Property

    Public ReadOnly Property objPayload As ITweDataPayload Implements ITweDataFormat.objPayload
        Get
            Return _objPayload
        End Get
    End Property

    Sub New(ByRef b() As Byte)
        If Not parseByteArray(b) Then
            Throw New Exception
        End If
    End Sub

End Class
