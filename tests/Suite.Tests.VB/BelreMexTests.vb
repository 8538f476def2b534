''' <summary>
''' Checks the BelreMex config classes and ConnectionManager against real files. A two-line sorted
''' list is written and read back through ConfigJSONBase. A missing file must give a not-OK result.
''' A Modbus TCP server file is read and its address turned into bytes. A successful init must save
''' its connection string. Each test writes to a temp file or to DBConnection.js in the program
''' folder, and deletes it afterwards; the database test needs a reachable SQL Server, named by
''' SUITE_SQL_CONNECTION or else a local default.
''' </summary>
Public Class BelreMexTests
    <Fact>
    Public Sub ConfigJSONBase_RoundTripsTwoLines()
        Dim xFile = Path.GetTempFileName()
        Dim xList As New SortedList(Of String, ConfigRalteRia)
        For Each xCode In {"1#", "2#"}
            ' The table name takes the code's first character, so "1#" gives "T1" and "2#" gives
            ' "T2".
            Dim xLine As New ConfigRalteRia With {.lineCode = xCode, .mCommPort = "/tmp/tty" & xCode, .mTableName = "T" & xCode.Substring(0, 1)}
            xLine.mDataConfig.Add(New ConfigRalteRiaCommItem With {.dataAddress = "0340", .mDataType = EMModubsDataType.Float, .mModbusAddress = 1, .mValue = 5})
            xList.Add(xCode, xLine)
        Next
        ' The temp path is rooted, so Path.Combine inside ConfigJSONBase returns it unchanged and
        ' the base directory is not used.
        Assert.Equal(EMHandleResult.handleOK, ConfigJSONBase(Of ConfigRalteRia).writeSortedList(xList, xFile).mResult)
        Dim xRead = ConfigJSONBase(Of ConfigRalteRia).readSortedList(xFile)
        File.Delete(xFile)
        Assert.Equal(EMHandleResult.handleOK, xRead.mResult)
        ' SortedList keeps its keys in order, so they come back as "1#" then "2#".
        Assert.Equal({"1#", "2#"}, xRead.mValue.Keys)
        Dim xLine2 = xRead.mValue("2#")
        ' mGID is serialized, so the value read overwrites the new Guid that the initializer gives
        ' the read object.
        Assert.Equal(xList("2#").mGID, xLine2.mGID)
        Assert.Equal("T2", xLine2.mTableName)
        Assert.Equal(EMModubsDataType.Float, xLine2.mDataConfig.Single.mDataType)
        ' mRWLock is JsonIgnore, so the read line gets a fresh, unheld lock from its initializer,
        ' and taking it at once succeeds.
        Assert.True(xLine2.mRWLock.TryEnterWriteLock(0))
    End Sub

    <Fact>
    Public Sub ConfigJSONBase_MissingFileIsNotOK()
        ' The relative name is resolved against the base directory, and the read error's message
        ' carries that path, so mInfo contains the name.
        Dim xRead = ConfigJSONBase(Of ConfigRalteRia).readSortedList("NoSuchComList.js")
        Assert.NotEqual(EMHandleResult.handleOK, xRead.mResult)
        Assert.Contains("NoSuchComList.js", xRead.mInfo)
    End Sub

    <Fact>
    Public Sub ConfigModbusTcpServer_ReadsAndGivesAddressBytes()
        Dim xFile = Path.GetTempFileName()
        File.WriteAllText(xFile, "{""mName"":""Modbus"",""mDeviceAddress"":""127.0.0.1"",""mCommPort"":15020,""mCellAddress"":1}")
        ' The constructor sets mProtocolType, which the JSON does not name; the file is passed in
        ' place of cFileName.
        Dim xRead = ConfigModbusTcpServer.read(xFile)
        File.Delete(xFile)
        Assert.Equal(EMHandleResult.handleOK, xRead.mResult)
        Assert.Equal(EMCommDevProtocol.ModbusTcpServer, xRead.mValue.mProtocolType)
        Assert.Equal(15020, xRead.mValue.mCommPort)
        Assert.Equal(New Byte() {127, 0, 0, 1}, xRead.mValue.getIPByte().mValue)
        ' 300 does not fit in one address byte, so TryParse fails.
        xRead.mValue.mDeviceAddress = "127.0.0.300"
        Assert.NotEqual(EMHandleResult.handleOK, xRead.mValue.getIPByte().mResult)
    End Sub

    ''' <summary>
    ''' Needs the SQL Server stand-in (test.sh starts it).
    ''' </summary>
    <Fact>
    Public Sub ConnectionManager_OpensAndSavesTheString()
        Dim xString = If(Environment.GetEnvironmentVariable("SUITE_SQL_CONNECTION"), "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=Suite#Test1")
        ' Opening first makes an unreachable server fail this test at once.
        Using xCheck As New SqlConnection(xString) ' fails here rather than hang in init's dialog
            xCheck.Open()
        End Using
        ' Deleting first makes the check below read only what init itself wrote.
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigDBConnection.cFileName))
        Try
            Using xManager As New ConnectionManager
                Assert.Equal(EMHandleResult.handleOK, xManager.init(xString).mResult)
                Assert.True(xManager.mOK)
            End Using
            Assert.Equal(xString, ConfigDBConnection.read().mValue.mConnectionString)
        Finally
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigDBConnection.cFileName))
        End Try
    End Sub
End Class
