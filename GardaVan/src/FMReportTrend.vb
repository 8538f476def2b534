''' <summary>
''' GardaVan's main form: reads the line config, connects to the database and shows one trend
''' panel for each data item marked mDefaultView.
''' </summary>
Public Class FMReportTrend
    Inherits Form

    '生产线配置，按lineCode排序
    Public Shared mSanJinConfigData As SortedList(Of String, ConfigRalteRia)

    Public Shared mConnectionManager As ConnectionManager

    Public Sub New()
        Text = My.Application.Info.Title
        Size = New Size(1200, 680)
        AutoScroll = True
    End Sub

    Private Sub FMReportTrend_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim xConfig = ConfigJSONBase(Of ConfigRalteRia).readSortedList("ComListConfig.js")
        If xConfig.mResult <> EMHandleResult.handleOK Then
            MsgBox("读取生产线配置出现错误：" & xConfig.mInfo, MsgBoxStyle.OkOnly, Text)
            Close()
            Return
        End If
        mSanJinConfigData = xConfig.mValue

        mConnectionManager = New ConnectionManager
        Dim xResult = mConnectionManager.init(My.Settings.myConnectionString1)
        If xResult.mResult <> EMHandleResult.handleOK Then
            MsgBox(xResult.mValue, MsgBoxStyle.OkOnly, Text)
            Close()
            Return
        End If

        ' Each panel picks, on its own load, the next default-view item that no panel shows yet.
        For Each xLine In mSanJinConfigData.Values
            For Each xItem In xLine.mDataConfig.FindAll(Function(p) p.mDefaultView.GetValueOrDefault)
                Dim xTrend As New UCOneTrend With {.Dock = DockStyle.Top}
                Controls.Add(xTrend)
                xTrend.BringToFront()
            Next
        Next
    End Sub

    Private Sub FMReportTrend_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If mConnectionManager IsNot Nothing Then mConnectionManager.Dispose()
    End Sub
End Class
