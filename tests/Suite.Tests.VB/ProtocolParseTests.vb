''' <summary>
''' Checks how ProtocolParse cuts a byte stream into frames and judges each one. It covers content
''' frames bounded by STX and ETX, with or without check bytes, and Modbus requests that carry a
''' CRC. jswParse builds the content parser the way the JSW protocol sets it up. Each test feeds one
''' or more chunks to handleMessage and checks the mResult and mValue of every result that comes
''' back. The parser keeps a partial frame from one call to the next, and it drops any bytes that
''' come before STX. The last test checks that getAndCode keeps only the low 16 bits of a byte sum.
''' </summary>
Public Class ProtocolParseTests
    Private Shared ReadOnly Frame1 As Byte() = {2, 82, 68, 49, 46, 53, 44, 50, 3}   'STX "RD1.5,2" ETX
    Private Shared ReadOnly Frame2 As Byte() = {2, 82, 68, 55, 46, 50, 53, 3}       'STX "RD7.25" ETX

    ' As ProtocolJSW.initProtocolParse sets it up.
    Private Shared Function jswParse() As ProtocolParse
        Dim p = New ProtocolParse(EMParseType.byContent, 4)
        p.setMessageBegin(ProtocolParse.STX)
        p.setMessageEnd(ProtocolParse.ETX)
        p.setCheckType(EMCheckType.none, 0)
        Return p
    End Function

    <Fact>
    Public Sub TwoFramesInOneChunk_BytesBeforeStxDropped()
        Dim res = jswParse().handleMessage(New Byte() {65, 66, 13}.Concat(Frame1).Concat(Frame2).ToArray())
        Assert.Equal(2, res.Count)
        Assert.True(res.All(Function(r) r.mResult = EMHandleResult.handleOK))
        Assert.Equal(Frame1, res(0).mValue)
        Assert.Equal(Frame2, res(1).mValue)
    End Sub

    <Fact>
    Public Sub FrameSplitOverTwoChunks()
        Dim p = jswParse()
        ' These first five bytes contain no ETX, so nothing comes back yet; the parser has to keep
        ' them until the next call completes the frame.
        Assert.Empty(p.handleMessage(Frame1.Take(5).ToArray()))
        Dim res = p.handleMessage(Frame1.Skip(5).ToArray())
        Assert.Equal(Frame1, Assert.Single(res).mValue)
    End Sub

    ' STX "12345678" ETX followed by the check bytes worked out by hand for each check type.
    <Theory>
    <InlineData(EMCheckType.crcCheck, New Byte() {&H6C, &H65})>
    <InlineData(EMCheckType.enrafCheck, New Byte() {&HB})>
    <InlineData(EMCheckType.andCheck, New Byte() {&H1, &HA9})>
    Public Sub CheckAcceptsGoodFrameAndRejectsBad(pCheck As EMCheckType, pCode As Byte())
        Dim good = New Byte() {2}.Concat(Text.Encoding.ASCII.GetBytes("12345678")).Concat({CByte(3)}).Concat(pCode).ToArray()
        ' ToArray makes a copy, so changing bad leaves good as it is. bad keeps good's check
        ' bytes, so its changed digit makes the check fail.
        Dim bad = good.ToArray()
        bad(1) = AscW("9"c)
        ' The frame markers and the check type are given straight to the constructor here, not
        ' through the setters that jswParse uses.
        Dim p = New ProtocolParse({2}, {3}, 4, pCheck)
        Dim res = p.handleMessage(good.Concat(bad).ToArray())
        Assert.Equal(2, res.Count)
        Assert.Equal(EMHandleResult.handleOK, res(0).mResult)
        Assert.Equal(good, res(0).mValue)
        Assert.Equal(EMHandleResult.handleFail, res(1).mResult)
    End Sub

    <Fact>
    Public Sub ModbusRequestWithAGoodCrcIsTaken()
        ' Read ten holding registers from 0 at unit 1, CRC C5 CD.
        Dim request As Byte() = {1, 3, 0, 0, 0, 10, &HC5, &HCD}
        Dim res = New ProtocolParse(EMParseType.modbusRequest).handleMessage(request)
        Assert.Equal(EMHandleResult.handleOK, Assert.Single(res).mResult)
        Assert.Equal(request, res(0).mValue)
    End Sub

    <Fact>
    Public Sub SumCheckKeepsTheLow16BitsOfALargeSum()
        ' 300 bytes of 0xFF add up to 76500, 0x12AD4.
        Assert.Equal(New Byte() {&H2A, &HD4}, ProtocolParse.getAndCode(Enumerable.Repeat(CByte(&HFF), 300).ToArray()))
    End Sub
End Class
