''' <summary>
''' Decodes PAL frames through ReadFrame and checks the elements that ClsDataPayloadPalSensors
''' builds. After the 14 header bytes comes a byte equal to the element count. Each element then
''' reads as format byte, sensor code, extra byte, data length in bytes and data, so a Word_U with
''' length 04 holds two values.
''' </summary>
Public Class ClsDataPayloadPalSensorsTests

    Private Shared Function ReadPal(ByVal frame As String) As ClsDataPayloadPalSensors
        Return Assert.IsType(Of ClsDataPayloadPalSensors)(ReadFrame(frame).objFormat.objPayload)
    End Function

    <Fact>
    Public Sub EachDataTypeGivesItsTypedValues()
        ' Byte_U, Byte_S, Word_U, Word_S, DWord_U, DWord_S and Hex, in that order.
        Dim e = ReadPal(":80000000A800018101234501808207000100010504020002FE05010300040102FFFF05040002FE0C020500041234567806060008FFFFFFFE0000000303010003AABBCC4A").Elements

        Assert.Equal(7, e.Length)
        Assert.Equal(New Byte() {5}, e(0).Data)
        Assert.Equal(New SByte() {-2, 5}, e(1).Data)
        Assert.Equal(New UShort() {258, &HFFFF}, e(2).Data)
        Assert.Equal(New Short() {-500}, e(3).Data)
        Assert.Equal(New UInteger() {&H12345678UI}, e(4).Data)
        Assert.Equal(New Integer() {-2, 3}, e(5).Data)
        Assert.Equal(New Byte() {&HAA, &HBB, &HCC}, e(6).Data)
    End Sub

    <Fact>
    Public Sub ErrorElementKeepsTheNextAlignedAndExFollowsBit4()
        ' An error (code 5) with two data bytes, a Word_U with extra byte &H2A, a Word_U without.
        Dim e = ReadPal(":80000000A80001810123450180820385070002112211082A020BB8010900020064AE").Elements

        Assert.True(e(0).IsError)
        Assert.Equal(CByte(5), e(0).ErrorCode)
        Assert.Null(e(0).Data)
        Assert.False(e(1).IsError)
        Assert.Equal(CType(&H2A, Byte?), e(1).Ex)
        Assert.Equal(New UShort() {3000}, e(1).Data)
        Assert.Null(e(2).Ex)
        Assert.Equal(New UShort() {100}, e(2).Data)
    End Sub

    <Fact>
    Public Sub SensorCodeLookupGivesMatchesInPacketOrder()
        ' Codes 1, 2, 1: values 10, 20, 30.
        Dim p = ReadPal(":80000000A800018101234501808203000100010A0002000114000100011EA4")

        ' The index is a sensor code, not a position.
        Assert.Equal({10, 30}, p(1).Select(Function(x) CInt(x.Data(0))))
        Assert.Empty(p(3))
    End Sub

    <Fact>
    Public Sub DataLengthZeroFailsThePacket()
        ' The only element's length byte is 00.
        Assert.Null(ReadFrame(":80000000A80001810123450180820100010000E8").objFormat)
    End Sub

End Class
