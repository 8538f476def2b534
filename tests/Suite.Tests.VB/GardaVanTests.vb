' The VB tests share files beside them (DBConnection.js) and the programs' Shared state, so they
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' GardaVan's trend panel as FMReportTrend joins it, against the SQL Server stand-in.
Public Class GardaVanTests
    ''' <summary>
    ''' The connection string comes from SUITE_SQL_CONNECTION when it is set; otherwise the tests
    ''' use a local server on port 14330, database master.
    ''' </summary>
    Private Shared ReadOnly cs As String = If(Environment.GetEnvironmentVariable("SUITE_SQL_CONNECTION"), "Data Source=127.0.0.1,14330;Initial Catalog=master;User ID=sa;Password=Suite#Test1")

    ' A line whose table holds rows saved pAges seconds ago, with a default-view item f0340.
    Private Shared Function lineWithRows(ParamArray pAges() As Integer) As ConfigRalteRia
        ' Eight hex characters from a new Guid give each test its own table, so no test sees
        ' another test's rows.
        Dim xTable = "tTrend" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using c As New SqlConnection(cs)
            c.Open()
            ' The value column is f plus the item's dataAddress 0340, and the trend is expected to
            ' read it. fSaveTime is the time the window is measured against.
            Using cmd As New SqlCommand("CREATE TABLE " & xTable & " (fID int IDENTITY(1,1) NOT NULL PRIMARY KEY, fSaveTime datetime NOT NULL DEFAULT getdate(), f0340 float NULL)", c)
                cmd.ExecuteNonQuery()
            End Using
            For Each xAge In pAges
                Using cmd As New SqlCommand("INSERT INTO " & xTable & " (fSaveTime, f0340) VALUES (@t, @v)", c)
                    ' Each row is timed pAge seconds before now and holds pAge / 10. Ages 30 and
                    ' 20 store 3.0 and 2.0, and age 10000 stores 1000.
                    cmd.Parameters.AddWithValue("@t", Date.Now.AddSeconds(-xAge))
                    cmd.Parameters.AddWithValue("@v", xAge / 10)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim xLine As New ConfigRalteRia With {.lineCode = "1#", .mTableName = xTable}
        ' This is the line's only item, and it is marked mDefaultView, so a new panel is expected
        ' to choose it as mDataItem.
        xLine.mDataConfig.Add(New ConfigRalteRiaCommItem With {.dataAddress = "0340", .mShowIndex = 1, .mDefaultView = True})
        Return xLine
    End Function

    Private Shared Function startTrend(pLine As ConfigRalteRia) As UCOneTrend
        ' This replaces shared state: the trend panel sees only this one line, keyed by its
        ' lineCode.
        FMReportTrend.mSanJinConfigData = New SortedList(Of String, ConfigRalteRia) From {{pLine.lineCode, pLine}}
        ' Removes any connection file of this name left in the base directory by an earlier test,
        ' so init(cs) below starts without it.
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigDBConnection.cFileName))
        FMReportTrend.mConnectionManager = New ConnectionManager
        Assert.Equal(EMHandleResult.handleOK, FMReportTrend.mConnectionManager.init(cs).mResult)
        ' The panel is created only after the shared line list and the connection manager are in
        ' place.
        Dim xTrend As New UCOneTrend
        Assert.Equal(EMHandleResult.handleOK, xTrend.init().mResult)
        Return xTrend
    End Function

    <Fact>
    Public Sub TrendReadsHistoryAndThenOnlyNewerRows()
        ' The two rows 30 s and 20 s old fall inside the 500 s window; the row 10000 s old falls
        ' outside it.
        Dim xLine = lineWithRows(30, 20, 10000)
        Using xTrend = startTrend(xLine)
            Assert.Same(xLine.mDataConfig(0), xTrend.mDataItem)
            ' The window is 500 s at the slider's 1 s: the row 10000 s old stays out.
            Dim xHistory = xTrend.getHistoryData()
            Assert.Equal(EMHandleResult.handleOK, xHistory.mResult)
            ' The values are compared as Single and sorted first, so the order in which the rows
            ' come back does not matter.
            Assert.Equal({3.0F, 2.0F}, xHistory.mValue.Select(Function(p) p.mValue2).OrderByDescending(Function(v) v))

            ' No row is newer than the history just read, so the call reports that no data was
            ' read. This shows getNewData looks only past what it has already read.
            Assert.Equal("未读取到数据", xTrend.getNewData().mInfo)
            Using c As New SqlConnection(cs), cmd As New SqlCommand("INSERT INTO " & xLine.mTableName & " (fSaveTime, f0340) VALUES (@t, 7.5)", c)
                ' The row is timed 5 s in the future, so it is newer than every row already read,
                ' however little time has passed.
                cmd.Parameters.AddWithValue("@t", Date.Now.AddSeconds(5))
                c.Open()
                cmd.ExecuteNonQuery()
            End Using
            Dim xNew = xTrend.getNewData()
            Assert.Equal(EMHandleResult.handleOK, xNew.mResult)
            Assert.Equal(7.5F, xNew.mValue.mValue2)
        End Using
    End Sub

    <Fact>
    Public Sub TrendSaysSoWhenTheTableIsEmptyOrNoItemIsChosen()
        ' With no ages the table is empty, so even the history read finds nothing.
        Using xTrend = startTrend(lineWithRows())
            Assert.Equal("未读取到数据", xTrend.getHistoryData().mInfo)
            ' With no item chosen, the history read fails and the new-data read asks for an item
            ' to be chosen.
            xTrend.mDataItem = Nothing
            Assert.Equal(EMHandleResult.handleFail, xTrend.getHistoryData().mResult)
            Assert.Equal("请选持要显示的数据项", xTrend.getNewData().mInfo)
        End Using
    End Sub

    <Fact>
    Public Sub PanelTakesTheFirstItemWhenEveryDefaultIsShowing()
        Dim xLine = lineWithRows()
        ' The only default item is already showing and the added item is not a default, yet the
        ' panel still takes mDataConfig(0).
        xLine.mDataConfig(0).mShowing = True ' another panel shows it
        xLine.mDataConfig.Add(New ConfigRalteRiaCommItem With {.dataAddress = "0342", .mShowIndex = 2, .mDefaultView = False})
        Using xTrend = startTrend(xLine)
            Assert.Same(xLine.mDataConfig(0), xTrend.mDataItem)
        End Using
    End Sub
End Class
