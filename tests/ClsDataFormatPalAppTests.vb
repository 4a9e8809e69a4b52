''' <summary>
''' Checks ClsDataFormatPalApp through the ASCII presentation, feeding frames byte by byte with
''' ReadFrame, which also asserts that each one reaches COMPLETE. Standard frames decode to format
''' type 1, and the status frame writes back as the same text plus CRLF. A PAL frame gives type 2
''' and no bytes. In every frame here the bytes sum to a multiple of 256, last byte included, so
''' changing any byte needs a matching change to the last.
''' </summary>
Public Class ClsDataFormatPalAppTests

    Private Const StatusFrame As String = ":78811501A881012345001234000BB81A050F102030FFC900"

    <Fact>
    Public Sub StatusFrameDecodesAndWritesBackTheSameAscii()
        Dim p = ReadFrame(StatusFrame)

        Assert.Equal(CByte(1), p.objFormat.byFormatType)
        Dim s = Assert.IsType(Of ClsDataPayloadStdApp_0x81)(p.objFormat.objPayload)
        Assert.Equal(&H81012345UI, s.iAddrSender)
        Assert.Equal(CByte(&HA8), s.byLQI)
        Assert.Equal(CUShort(&H1234), s.iTimeStamp)
        Assert.Equal(CUShort(3000), s.iVolt)
        Assert.Equal(CUShort(5), s.iBtnMask)
        Assert.Equal(CUShort(&HF), s.iBtnUsedMask)
        Assert.Equal(New UShort() {&H104, &H208, &H300, &HFFFF}, {s(0), s(1), s(2), s(3)})
        Assert.Equal(StatusFrame & vbCrLf, System.Text.Encoding.ASCII.GetString(p.toByteArray()))
    End Sub

    <Fact>
    Public Sub CommandFrameIsWrittenFromValuesAndReadBack()
        Dim payload = New ClsDataPayloadStdApp_0x80(5, &HF, New UShort() {&H123, &H456, &H789, &HFFFF}).toByteArray()
        Dim b(payload.Length + 1) As Byte
        b(0) = &H78
        b(1) = &H80
        payload.CopyTo(b, 2)
        Dim ascii = System.Text.Encoding.ASCII.GetString(New ClsDataPresentationAscii(New ClsDataFormatPalApp(b)).toByteArray())
        ' Each PWM value appears as two bytes, high byte first (&H123 as 01 23), after the bytes
        ' 01, 05 for the button mask and 0F for the used mask.
        Assert.Equal(":788001050F012304560789FFFFE7" & vbCrLf, ascii)

        Dim c = Assert.IsType(Of ClsDataPayloadStdApp_0x80)(ReadFrame(ascii.TrimEnd()).objFormat.objPayload)
        Assert.Equal(5, c.iBtnMask)
        Assert.Equal(&HF, c.iBtnUsedMask)
        Assert.Equal(New UShort() {&H123, &H456, &H789, &HFFFF}, {c(0), c(1), c(2), c(3)})
    End Sub

    <Fact>
    Public Sub PalFrameGivesPalFormatAndNoAscii()
        Dim p = ReadFrame(":80000000A8000181012345018082010001000105E2")

        Assert.Equal(CByte(2), p.objFormat.byFormatType)
        Assert.IsType(Of ClsDataPayloadPalSensors)(p.objFormat.objPayload)
        Assert.Null(p.toByteArray())
        ' With no bytes to show, only the time in brackets is left.
        Assert.Equal(" (" & p.timeGot.ToString & ")", p.ToString())
    End Sub

    <Fact>
    Public Sub RejectedPayloadAndReservedFirstByteCompleteWithNoFormat()
        ' Flag byte 0: the &H81 payload rejects it.
        Assert.Null(ReadFrame(":78811500A881012345001234000BB81A050F102030FFC901").objFormat)
        ' F0 replaces 78 and the last byte falls from 00 to 88 by the same &H78, so only the first
        ' byte differs in meaning.
        Assert.Null(ReadFrame(":F0811501A881012345001234000BB81A050F102030FFC988").objFormat)
        ' Only the LRC: the payload is empty.
        Assert.Null(ReadFrame(":00").objFormat)
    End Sub

End Class
