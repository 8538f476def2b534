' TorroFen's jobs as FMShow joins them. Serial lines are socat pty pairs (the process needs
' stubs/serial/libptyserial.so in LD_PRELOAD); the database is the SQL Server stand-in.
Public Class TorroFenTests
    Private Shared Function item(pAddress As String, pType As EMModubsDataType, pModbusAddress As Integer, Optional pValue As Decimal? = Nothing) As ConfigRalteRiaCommItem
        ' mValue stays Nothing unless a value is given, so the polling tests start with every item
        ' empty.
        Return New ConfigRalteRiaCommItem With {.dataAddress = pAddress, .mDataType = pType, .mModbusAddress = pModbusAddress, .mValue = pValue}
    End Function

    Private Shared Function line(pPort As String, pTable As String, ParamArray pItems() As ConfigRalteRiaCommItem) As ConfigRalteRia
        ' The line runs at 9600 baud with 8 data bits and one stop bit; the tests that need no
        ' serial port pass an empty port name.
        Dim c = New ConfigRalteRia With {.lineCode = "1#", .mCommPort = pPort, .mTableName = pTable, .baudRate = 9600, .dataBits = 8, .stopBits = IO.Ports.StopBits.One, .mDelayMSecond = 500}
        c.mDataConfig.AddRange(pItems)
        Return c
    End Function

    Private Shared Function values(pLine As ConfigRalteRia) As Decimal?()
        Return pLine.mDataConfig.Select(Function(i) i.mValue).ToArray()
    End Function

    Private Shared Function frame(pText As String) As Byte()
        ' Wraps the text between STX (2) and ETX (3), the same bounds that the JSW parser looks
        ' for.
        Return Text.Encoding.ASCII.GetBytes(ChrW(2) & pText & ChrW(3))
    End Function

    <Fact>
    Public Sub PollFillsTheLineItemsFromTheMeter()
        Dim lineEnd As String = Nothing, devEnd As String = Nothing
        Dim socat = ptyPair(lineEnd, devEnd)
        Dim dir = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Climbs up from the test output directory until it finds the one that holds stubs/Meter,
        ' and takes the stub meter's Meter.dll from there.
        Do Until IO.Directory.Exists(IO.Path.Combine(dir.FullName, "stubs", "Meter"))
            dir = dir.Parent
        Loop
        Dim meterDll = IO.Directory.GetFiles(IO.Path.Combine(dir.FullName, "stubs", "Meter", "bin"), "Meter.dll", IO.SearchOption.AllDirectories).First()
        ' The stub meter runs on the device end of the pty pair and is given a value for each
        ' address, which it sends back when the program asks.
        Dim meter = Process.Start(New ProcessStartInfo("dotnet", $"{meterDll} {devEnd} 0340=215.5 0342=1200 0344=-70000") With {.UseShellExecute = False})
        Dim cfg = line(lineEnd, Nothing, item("0340", EMModubsDataType.Float, 1), item("0342", EMModubsDataType.UInt16, 3), item("0344", EMModubsDataType.Int32, 5))
        Dim protocol As New ProtocolJSW(cfg)
        Try
            protocol.init()
            Assert.Equal(EMHandleResult.handleOK, protocol.run().mResult)
            ' Polling runs on its own, so the test waits up to 15 s for every item to be filled.
            Assert.True(waitUntil(Function() values(cfg).All(Function(v) v.HasValue), 15000))
            Assert.Equal(New Decimal?() {215.5D, 1200D, -70000D}, values(cfg))
        Finally
            ' This runs in Finally, so the protocol, the meter process and socat are all stopped
            ' even when an assertion fails.
            protocol.Dispose()
            [stop](meter)
            [stop](socat)
        End Try
    End Sub

    <Fact>
    Public Sub ReplyThatDoesNotParseOrAnswersNoRequestLeavesTheValues()
        Dim lineEnd As String = Nothing, devEnd As String = Nothing
        Dim socat = ptyPair(lineEnd, devEnd)
        Dim cfg = line(lineEnd, Nothing, item("0340", EMModubsDataType.Float, 1), item("0342", EMModubsDataType.UInt16, 3))
        Dim protocol As New ProtocolJSW(cfg)
        Dim requested As Integer = 0
        ' A plain adapter plays the device. Its receive callback counts CR bytes (13) as the
        ' requests it has seen. The callback runs off the test thread, so the count is updated
        ' with Interlocked.
        Dim device As New ComAdapterBase(line(devEnd, Nothing), Sub(b) Interlocked.Add(requested, b.Count(Function(x) x = 13)))
        Try
            protocol.init() : protocol.run()
            device.init() : device.run()
            ' The test waits until a request is pending, so the replies below have a request to
            ' answer.
            Assert.True(waitUntil(Function() requested > 0))
            ' D9,x cannot be read as two numbers, so after 300 ms both values must still be
            ' Nothing.
            device.sendData(frame("D9,x"))
            Thread.Sleep(300)
            Assert.Equal(New Decimal?() {Nothing, Nothing}, values(cfg))
            ' The first reply answers the pending request; the second finds none pending.
            device.sendData(frame("D1.5,2").Concat(frame("D7,8")).ToArray())
            Assert.True(waitUntil(Function() values(cfg).All(Function(v) v.HasValue)))
            ' This pause gives the second frame time to be handled, so the check below shows that
            ' 7 and 8 did not overwrite 1.5 and 2.
            Thread.Sleep(300)
            Assert.Equal(New Decimal?() {1.5D, 2D}, values(cfg))
        Finally
            protocol.Dispose()
            device.Dispose()
            [stop](socat)
        End Try
    End Sub

    ' The words of the register table from pAddress read back in the item's type.
    Private Shared Function readBack(pAddress As Integer, pType As EMModubsDataType) As Decimal
        ' Takes up to four words from pAddress and turns each into bytes with BitConverter in
        ' machine order, then reads the type from the start. On a little-endian machine an Int32
        ' at 5 is word 5 plus word 6 times 65536, and a Double at 11 uses words 11 to 14.
        Dim b = MyHub.mModbusData.HoldingRegisters.Skip(pAddress).Take(4).SelectMany(Function(w) BitConverter.GetBytes(w)).ToArray()
        Select Case pType
            Case EMModubsDataType.Int16 : Return BitConverter.ToInt16(b, 0)
            Case EMModubsDataType.UInt16 : Return BitConverter.ToUInt16(b, 0)
            Case EMModubsDataType.Int32 : Return BitConverter.ToInt32(b, 0)
            Case EMModubsDataType.UInt32 : Return BitConverter.ToUInt32(b, 0)
            Case EMModubsDataType.Float : Return CDec(BitConverter.ToSingle(b, 0))
            Case Else : Return CDec(BitConverter.ToDouble(b, 0))
        End Select
    End Function

    <Fact>
    Public Sub RegistersHoldEachItemInItsTypeAtItsModbusAddress()
        ' The Modbus addresses sit two apart. The 16-bit types use one word and the 32-bit types
        ' use two, so no register is shared. The Double at 11 is last, so its four words overlap
        ' nothing. 4000000000 is too large for Int32 and checks the unsigned path.
        Dim cfg = line("", Nothing, item("1", EMModubsDataType.Int16, 1, -12), item("2", EMModubsDataType.UInt16, 3, 1200),
                       item("3", EMModubsDataType.Int32, 5, -70000), item("4", EMModubsDataType.UInt32, 7, 4000000000D),
                       item("5", EMModubsDataType.Float, 9, 98.5D), item("6", EMModubsDataType.Double, 11, 2.25D))
        MyHub.mSanJinConfigData = New SortedList(Of String, ConfigRalteRia) From {{"1#", cfg}}
        ' A fresh register store and a line list with only 1# replace the shared MyHub state, so
        ' registers left by other tests do not interfere.
        MyHub.mModbusData = New Modbus.Data.DataStore
        Using form As New FMShow
            ' The private methods are reached through reflection. initModbusData must lay out the
            ' registers from the items' starting mValue.
            GetType(FMShow).GetMethod("initModbusData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing)
            Assert.Equal(values(cfg).Select(Function(v) v.Value), cfg.mDataConfig.Select(Function(i) readBack(i.mModbusAddress, i.mDataType)))
            ' A reading from the line rewrites the same registers.
            Dim reading = {-7D, 65000D, 123456D, 5D, -0.25D, -1.5D}
            For i = 0 To reading.Length - 1
                cfg.mDataConfig(i).mValue = reading(i)
            Next
            GetType(FMShow).GetMethod("updateModbusData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {"1#"})
            Assert.Equal(values(cfg).Select(Function(v) v.Value), cfg.mDataConfig.Select(Function(i) readBack(i.mModbusAddress, i.mDataType)))
        End Using
    End Sub

    Private Shared Sub execute(pConnection As String, pSql As String, ParamArray pTimes() As Date)
        Using c As New SqlConnection(pConnection), cmd As New SqlCommand(pSql, c)
            ' The parameters are named @t0, @t1 and so on, in the order the times are given, to
            ' match the SQL text.
            For i = 0 To pTimes.Length - 1
                cmd.Parameters.AddWithValue("@t" & i, pTimes(i))
            Next
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function rows(pConnection As String, pTable As String) As List(Of String)
        Dim xRows As New List(Of String)
        Using c As New SqlConnection(pConnection), cmd As New SqlCommand("SELECT f0340, f0342 FROM " & pTable & " ORDER BY fID", c)
            c.Open()
            Using r = cmd.ExecuteReader()
                Do While r.Read()
                    ' Convert.ToString turns a NULL column into an empty string, so a row with no
                    ' f0342 reads as "2,".
                    xRows.Add(Convert.ToString(r(0)) & "," & Convert.ToString(r(1)))
                Loop
            End Using
        End Using
        Return xRows
    End Function

    <Fact>
    Public Sub WriterAddsARowPerLineAndPurgesRowsOlderThan85Hours()
        Dim cs = If(Environment.GetEnvironmentVariable("SUITE_SQL_CONNECTION"), "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=Suite#Test1")
        Dim tables = {"tTorroFen" & Guid.NewGuid().ToString("N").Substring(0, 8), "tTorroFen" & Guid.NewGuid().ToString("N").Substring(0, 8)}
        For Each t In tables
            execute(cs, "CREATE TABLE " & t & " (fID int IDENTITY(1,1) NOT NULL PRIMARY KEY, fSaveTime datetime NOT NULL DEFAULT getdate(), f0340 float NULL, f0342 float NULL)")
            ' The rows are 86 h and 84 h old. Purging at 85 h removes only the row holding 1 and
            ' keeps the row holding 2.
            execute(cs, "INSERT INTO " & t & " (fSaveTime, f0340) VALUES (@t0, 1); INSERT INTO " & t & " (fSaveTime, f0340) VALUES (@t1, 2)", Date.Now.AddHours(-86), Date.Now.AddHours(-84))
        Next
        ' Removes any leftover connection file first, as the trend tests do, before the shared
        ' connection manager is set up from cs.
        IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigDBConnection.cFileName))
        MyHub.mConnectionManager = New ConnectionManager
        Assert.Equal(EMHandleResult.handleOK, MyHub.mConnectionManager.init(cs).mResult)
        MyHub.mSanJinConfigData = New SortedList(Of String, ConfigRalteRia) From {
            {"1#", line("", tables(0), item("0340", EMModubsDataType.Float, 1, 215.5D), item("0342", EMModubsDataType.UInt16, 3, 1200))},
            {"2#", line("", tables(1), item("0340", EMModubsDataType.Float, 1, 3.5D), item("0342", EMModubsDataType.UInt16, 3, 7))}}
        Using writer As New DBWriter
            Assert.Equal(EMHandleResult.handleOK, writer.init().mResult)
            writer.run()
            ' The first tick purges.
            Assert.True(waitUntil(Function() rows(cs, tables(1)).Count = 1))
            Assert.Equal(EMHandleResult.handleOK, writer.write().mResult)
        End Using
        ' Each line's row holds that line's own item values, written to the columns for 0340 and
        ' 0342.
        Assert.Equal({"2,", "215.5,1200"}, rows(cs, tables(0)))
        Assert.Equal({"2,", "3.5,7"}, rows(cs, tables(1)))
    End Sub

    <Fact>
    Public Sub ValueObjectWithoutAValueComparesWithOneThatHasIt()
        ' A ValueObject with no value must sort before one holding 5 and must not equal it.
        Dim xEmpty As New TorroFen.ValueObject("a", Nothing), xSet As New TorroFen.ValueObject("b", 5)
        Assert.True(xEmpty.CompareTo(xSet) < 0)
        Assert.False(xSet.Equals(xEmpty))
    End Sub

    <Fact>
    Public Sub BigEndianWordAndRequestKeyAreReadFromTheirPlaces()
        ' Words are read big-endian from the given offset: bytes 0x12 0x34 at offset 1 give
        ' 0x1234, and FF FE gives -2.
        Assert.Equal(CShort(&H1234), ModbusBinaryConverter.ToInt16({0, &H12, &H34}, 1))
        Assert.Equal(CShort(-2), ModbusBinaryConverter.ToInt16({&HFF, &HFE}, 0))
        Dim xRequest As New PacketJSWRequest("R", "4,0340")
        ' pack fills mBuffer, which is then read as ASCII and parsed into a new request; the
        ' command key R has to survive the round trip.
        xRequest.pack()
        Dim xParsed As New PacketJSWRequest
        Assert.Equal(EMHandleResult.handleOK, xParsed.parse(Text.Encoding.ASCII.GetString(xRequest.mBuffer)).mResult)
        Assert.Equal("R", xParsed.mCommandKey)
    End Sub

    ' The lamp reset that a packet queues finds the panel closed.
    <Fact>
    Public Sub LampResetAfterThePanelClosedIsDropped()
        For Each xPanel As Windows.Forms.Control In {New UCRalteRiaComm, New UCModbusComm}
            xPanel.CreateControl()
            xPanel.Dispose()
            ' Each panel is created and then disposed before closeLight is called, so the test
            ' passes as long as the late call raises nothing.
            xPanel.GetType().GetMethod("closeLight", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(xPanel, Nothing)
        Next
    End Sub

    <Fact>
    Public Sub HaltedHeartbeatHandsThePatrolMutexBack()
        Dim protocol As New ProtocolJSW(line("", Nothing))
        ' mHalt is set before the heartbeat starts. Join has no timeout, so a mutex kept by the
        ' heartbeat would hang this test instead of failing it.
        protocol.mHalt = True
        protocol.heartBeatBegin()
        Dim xSent As Boolean
        Dim xOther As New Thread(Sub() xSent = protocol.sendWaitCommand(Nothing))
        xOther.Start()
        xOther.Join()
        Assert.True(xSent)
        protocol.Dispose()
    End Sub

    ' Reads holding register pAddress from a Modbus TCP slave on 127.0.0.1:pPort.
    Private Shared Function readRegister(pPort As Integer, pAddress As Integer) As Integer
        Using c As New Net.Sockets.TcpClient("127.0.0.1", pPort), s = c.GetStream()
            ' The 12-byte Modbus TCP request carries transaction 1, protocol 0, length 6, unit 1
            ' and function 3, then the start address and a quantity of one. Only the low address
            ' byte is sent, so addresses go up to 255.
            s.Write({0, 1, 0, 0, 0, 6, 1, 3, 0, CByte(pAddress), 0, 1}, 0, 12)
            Dim b(10) As Byte, n As Integer
            ' The reply is 11 bytes: the 7-byte header, the function, the byte count and one
            ' register. Read can return fewer bytes, so the loop goes on until all 11 have
            ' arrived.
            Do While n < 11
                Dim r = s.Read(b, n, 11 - n)
                If r = 0 Then Throw New IO.IOException("The slave closed the connection.")
                n += r
            Loop
            ' The register comes back high byte first, at bytes 9 and 10.
            Return b(9) * 256 + b(10)
        End Using
    End Function

    <Fact>
    Public Sub ModbusChannelServesTheRegistersAndADisposedOneRaisesNoMoreEvents()
        MyHub.mModbusData = New Modbus.Data.DataStore
        ' The third word added is 1234, which readRegister at address 1 is expected to return.
        For Each w As UShort In {0, 0, 1234}
            MyHub.mModbusData.HoldingRegisters.Add(w)
        Next
        Dim xSends As New Concurrent.ConcurrentBag(Of Guid)
        ' Records the channel GID of every send event, so the events can be counted for each
        ' channel after one channel is disposed.
        Dim xCount As CommIOEventHandler = Sub(sender, e) If e.mCommMessageClass = EMCommMessageClass.send Then xSends.Add(e.mPacket.mCommConfig.mGID)
        AddHandler MyHub.mEvent.eCommIO, xCount
        Dim xChannels As New List(Of ModbusProtocolTcp)
        Try
            For i = 0 To 1
                ' A listener on port 0 is given a free port by the system and is stopped before
                ' the channel binds that port.
                Dim xFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                xFree.Start()
                Dim xConfig As New ConfigModbusTcpServer With {.mDeviceAddress = "127.0.0.1", .mCommPort = CType(xFree.LocalEndpoint, Net.IPEndPoint).Port, .mCellAddress = 1}
                xFree.Stop()
                Dim xChannel As New ModbusProtocolTcp(Nothing, xConfig)
                xChannels.Add(xChannel)
                Assert.Equal(EMHandleResult.handleOK, xChannel.init().mResult)
                xChannel.run()
                ' Connection attempts are repeated until the channel answers; a SocketException
                ' while it is not yet listening counts as not ready.
                Assert.True(waitUntil(Function()
                                          Try
                                              Return readRegister(xConfig.mCommPort, 1) = 1234
                                          Catch ex As Net.Sockets.SocketException
                                              Return False
                                          End Try
                                      End Function))
                ' The first channel is disposed after it has answered once; the second channel
                ' stays running.
                If i = 0 Then xChannel.Dispose()
            Next
            Assert.True(waitUntil(Function() xSends.Contains(xChannels(1).mGID)))
            Thread.Sleep(200)
            ' After the second channel has sent and a further 200 ms have passed, the first
            ' channel's GID must appear exactly once, for the one request it answered.
            Assert.Equal(1, xSends.Where(Function(g) g = xChannels(0).mGID).Count())
        Finally
            ' MyHub.mEvent is shared, so the handler is removed even when an assertion fails.
            RemoveHandler MyHub.mEvent.eCommIO, xCount
            xChannels.ForEach(Sub(c) c.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub ModbusExportInitialisesAgainAfterDispose()
        Dim xExport As New ModbusExport
        Try
            Assert.Equal(EMHandleResult.handleOK, xExport.init().mResult)
            xExport.Dispose()
            Assert.Equal(EMHandleResult.handleOK, xExport.init().mResult)
            ' A single protocol after the second init shows that Dispose cleared the list and init
            ' did not add to what the first call left.
            Assert.Single(xExport.mProtocolList)
        Finally
            xExport.Dispose()
        End Try
    End Sub
End Class
