' Shows one measured value of one production line as a live trend chart, along with its maximum,
' minimum, range, mean and three-sigma figures. Two combo boxes pick the line and the value from
' the shared configuration held by FMReportTrend. Picking a value marks it as shown and, once the
' control has loaded, rebuilds the chart. Loading creates the SQL agent, fills the combos, plots
' history over a window scaled by the interval, then starts the timer. Each due tick appends the
' newest row saved after _lastTime and recomputes the figures, with an AutoResetEvent keeping
' ticks and interval-driven rebuilds apart.
Imports BelreMex
Imports System.Windows.Forms.DataVisualization.Charting
Imports Lorvinix.ShareModule
Imports Lorvinix.DBProxy

'单条曲线控件
Public Class UCOneTrend

#Region "属性"

    '趋势数据
    Public Property mTrendList As List(Of TwoParameter(Of DateTime, Single))

    ''' <summary>
    ''' False while the Load handler runs init, so the combo selection handlers do not call reset
    ''' before the first chart is built; set True once the timer has started.
    ''' </summary>
    Public mLoaded As Boolean

    '使用的生产线配置
    Public Property mLine As ConfigRalteRia

    '数据配置
    Public Property mDataItem As ConfigRalteRiaCommItem

    Public Property mTitle As String

    ''' <summary>
    ''' Created in init before the chart is loaded, replaced in reset and disposed when the control
    ''' is disposed; getNewData and getHistoryData both clear and reuse it.
    ''' </summary>
    Private _DA As SqlAgent

    Dim mTestValue As Single = 115
    Dim mTarget As Integer = 1

    ''' <summary>
    ''' Starts signalled, so the first WaitOne succeeds; WaitOne takes the signal and Set gives it
    ''' back, letting the timer tick and the interval handler exclude each other.
    ''' </summary>
    Private _lock As Threading.AutoResetEvent = New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Serves two purposes: it paces the timer (a tick acts only once a full interval has passed
    ''' since it) and it is the lower bound on fSaveTime when the next new row is fetched.
    ''' </summary>
    Dim _lastTime As Date = Date.Now

    '从数据库中获取最新的数据
    Public Function getNewData() As HandleInfoResult(Of TwoParameter(Of Date, Single))
        ' Both guards return a failed result rather than throwing, so callers only inspect
        ' mResult.
        If mLine Is Nothing Then
            Return HandleInfoResult(Of TwoParameter(Of Date, Single)).createNotOKResult(EMHandleResult.handleFail, "请选持要显示的生产线")
        End If

        If mDataItem Is Nothing Then
            Return HandleInfoResult(Of TwoParameter(Of Date, Single)).createNotOKResult(EMHandleResult.handleFail, "请选持要显示的数据项")
        End If

        Try
            With _DA
                .clearAll()
                .objectName = mLine.mTableName
                ' Only one row is asked for, and only rows saved after the last completed tick
                ' qualify, so a tick adds at most one point.
                .mTopAmount = 1
                ' The column name is "f" plus the data address. The same name must be used when
                ' reading it back below.
                .addSelect("f" & mDataItem.dataAddress)
                .addSelect("fSaveTime")
                .clearCondition()
                .addCondition2("fSaveTime", CompareType.CT_大于, _lastTime, "时间")

                ' A false return is the normal outcome when nothing has been saved since the last
                ' tick; the timer then shows the message in the help label in the failure colour.
                If .selectOne(.objectName) Then
                    Dim xResult = New TwoParameter(Of Date, Single)(CDate(.Item("fSaveTime")), CSng(.Item("f" & mDataItem.dataAddress)))
                    Return New HandleInfoResult(Of TwoParameter(Of Date, Single))(EMHandleResult.handleOK, xResult)
                Else
                    Return HandleInfoResult(Of TwoParameter(Of Date, Single)).createNotOKResult(EMHandleResult.handleFail, "未读取到数据")
                End If
            End With
        Catch ex As Exception
            Return HandleInfoResult(Of TwoParameter(Of Date, Single)).createNotOKResult(EMHandleResult.handleFail, "读取数据库出现错误：" & ex.Message)
        End Try
    End Function

    '从数据库中获取最新的指定数量的数据
    Public Function getHistoryData() As HandleInfoResult(Of System.Collections.Generic.List(Of TwoParameter(Of Date, Single)))
        If mLine Is Nothing Then
            Return HandleInfoResult(Of List(Of TwoParameter(Of Date, Single))).createNotOKResult(EMHandleResult.handleFail, "请选持要显示的生产线")
        End If

        If mDataItem Is Nothing Then
            Return HandleInfoResult(Of List(Of TwoParameter(Of Date, Single))).createNotOKResult(EMHandleResult.handleFail, "请选持要显示的数据项")
        End If

        Dim xSampleInterval As Integer = xInterval.Value
        ' The window grows with the interval: with an interval of 5, it spans 5 × 500 = 2500
        ' seconds back from now. The factor 500 matches the point cap in showChart.
        Dim xWindow = New TimeSpan(0, 0, xSampleInterval * 500)
        Dim xTime = Date.Now.Subtract(xWindow)

        Try
            With _DA
                .clearAll()
                .objectName = mLine.mTableName
                .addSelect("f" & mDataItem.dataAddress)
                .addSelect("fSaveTime")
                .clearCondition()
                .addCondition2("fSaveTime", CompareType.CT_大于, xTime, "时间")
                ' Thins the rows to those whose fID modulo the interval is 0. With an interval of
                ' 5, that keeps ids 0, 5, 10 and so on, so sampling density follows the same
                ' setting as the timer.
                .addModCondition("fID", xSampleInterval, 0, LogicType.LT_等于, "间隔")

                Dim xDataTable = .select
                ' A null table or one with no rows is reported as failure, which makes initChart
                ' clear the previous trend list.
                If xDataTable IsNot Nothing AndAlso xDataTable.Rows.Count > 0 Then
                    Dim xResult = New List(Of TwoParameter(Of Date, Single))
                    For Each xRow As DataRow In xDataTable.Rows
                        xResult.Add(New TwoParameter(Of Date, Single)(CDate(xRow("fSaveTime")), CSng(xRow("f" & mDataItem.dataAddress))))
                    Next
                    Return New HandleInfoResult(Of List(Of TwoParameter(Of Date, Single)))(EMHandleResult.handleOK, xResult)
                Else
                    Return HandleInfoResult(Of List(Of TwoParameter(Of Date, Single))).createNotOKResult(EMHandleResult.handleFail, "未读取到数据")
                End If
            End With
        Catch ex As Exception
            Return HandleInfoResult(Of List(Of TwoParameter(Of Date, Single))).createNotOKResult(EMHandleResult.handleFail, "读取数据库出现错误：" & ex.Message)
        End Try
    End Function

#End Region

#Region "私有函数"

#Region "数据加载"

#Region "初始化"

    ''' <summary>
    ''' Setting SelectedIndex raises xProductLine_SelectedIndexChanged, which fills the data combo
    ''' and selects an item, so mLine and mDataItem are set by the time init calls initChart.
    ''' </summary>
    Private Sub initControl()
        xProductLine.Items.Clear()
        For Each xKey In FMReportTrend.mSanJinConfigData.Keys
            xProductLine.Items.Add(xKey)
        Next

        If xProductLine.Items.Count > 0 Then
            xProductLine.SelectedIndex = 0
        End If
    End Sub

#Region "生产线选择"

    Private Sub xProductLine_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles xProductLine.SelectedIndexChanged
        If xProductLine.SelectedItem IsNot Nothing Then
            initDataCombox(Convert.ToString(xProductLine.SelectedItem))
        End If
    End Sub

    '初始化机组号下的数据ComboBox
    Private Sub initDataCombox(pLine As String)
        ' Clearing the items can raise xData_SelectedIndexChanged with no selected item; the
        ' handler's null check ignores that call.
        xData.Items.Clear()

        If Not String.IsNullOrEmpty(pLine) Then
            xData.DisplayMember = "mText"

            If FMReportTrend.mSanJinConfigData.ContainsKey(pLine) Then
                mLine = FMReportTrend.mSanJinConfigData(pLine)
                ' Sorts the shared list in place by mShowIndex. The combo items are then added in
                ' list order, so an index from mDataConfig below is also a combo index.
                mLine.mDataConfig.Sort(Function(p1, p2) p1.mShowIndex.CompareTo(p2.mShowIndex))
                For Each xConfig In mLine.mDataConfig
                    Dim xValueObject = New ValueObject(Of String)
                    xValueObject.mText = String.Format("No.{0} {1}", xConfig.mShowIndex, xConfig.mTitle_CN)
                    ' The show index is the key used to find the config item again when a
                    ' selection is made. With duplicate show indexes, the first match in the list
                    ' is used.
                    xValueObject.mValue = xConfig.mShowIndex
                    ' Keeps the line key on each item so the selection handler can find the line
                    ' config without reading the other combo.
                    xValueObject.mUDData = pLine
                    xData.Items.Add(xValueObject)
                Next
            End If

            If xData.Items.Count > 0 Then
                Try
                    ' FindLastIndex gives -1 when no item is default-view and not yet showing; the
                    ' first item is taken then, as it is when the search throws.
                    xData.SelectedIndex = Math.Max(0, mLine.mDataConfig.FindLastIndex(Function(p1) p1.mDefaultView = True AndAlso p1.mShowing = False))
                Catch ex As Exception
                    xData.SelectedIndex = 0
                End Try

            End If
        End If
    End Sub

    Private Sub xData_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles xData.SelectedIndexChanged
        If xData.SelectedItem IsNot Nothing Then
            Dim xSelected = CType(xData.SelectedItem, ValueObject(Of String))
            If xSelected IsNot Nothing Then
                Dim xLine As String = xSelected.mUDData
                If FMReportTrend.mSanJinConfigData.ContainsKey(xLine) Then
                    ' The item is looked up in the shared config rather than copied, so the
                    ' mShowing flag set below is seen by every panel that uses this config.
                    Dim xItem As ConfigRalteRiaCommItem = FMReportTrend.mSanJinConfigData(xLine).mDataConfig.Find(Function(p) p.mShowIndex = xSelected.mValue)
                    ' The item this panel leaves is free again for the other panels' defaults.
                    If mDataItem IsNot Nothing Then mDataItem.mShowing = False
                    mDataItem = xItem
                    ' Marks the item as shown in the shared config. The default search above
                    ' skips it, so another panel built from the same config picks a different
                    ' default.
                    mDataItem.mShowing = True

                    ' Before loading finishes, init builds the chart itself, so the reset here
                    ' only covers later changes made by the user.
                    If mLoaded Then
                        '重置
                        reset()
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#End Region

#Region "趋势图"

#Region "初始化"
    ''' <summary>
    ''' Resets the chart for the current data item: fixed axis bounds when the item has them,
    ''' automatic scaling (NaN) when it does not, then the title, then the history points. The busy
    ''' indicator is stopped in Finally on every path, including the early return.
    ''' </summary>
    Private Function initChart() As HandleResult
        Try
            xCircular.Visible = True : xCircular.Start()
            If mDataItem Is Nothing Then
                Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "未选择要显示的数据项")
            End If


            ' mMax and mMin are only applied when set; otherwise NaN lets the chart scale that end
            ' of the Y axis to the data.
            If mDataItem.mMax IsNot Nothing Then
                xChart.ChartAreas("xChartArea").AxisY.Maximum = mDataItem.mMax
            Else
                xChart.ChartAreas("xChartArea").AxisY.Maximum = Double.NaN
            End If

            If mDataItem.mMin IsNot Nothing Then
                xChart.ChartAreas("xChartArea").AxisY.Minimum = mDataItem.mMin
            Else
                xChart.ChartAreas("xChartArea").AxisY.Minimum = Double.NaN
            End If

            xChart.Titles("xTitleTop").Text = String.Format("No.{0} {1}", mDataItem.mShowIndex, mDataItem.mTitle_CN)

            xChart.Series("Series1").Points.Clear()

            '获取历史趋势数据
            Dim xResult = getHistoryData()

            ' A successful read replaces the list object; a failed read empties the old list, so
            ' the chart stays blank instead of showing stale points.
            If xResult.mResult = EMHandleResult.handleOK Then
                mTrendList = xResult.mValue
            Else
                If mTrendList IsNot Nothing AndAlso mTrendList.Count > 0 Then
                    mTrendList.Clear()
                End If
            End If

            If mTrendList IsNot Nothing AndAlso mTrendList.Count > 0 Then
                For Each xValue In mTrendList
                    xChart.Series("Series1").Points.AddXY(xValue.mValue1, xValue.mValue2)
                Next
            End If

            Return HandleResult.mOKResult
        Catch ex As Exception
            showHelp(ex.Message, EMHandleResult.handleFail)
        Finally
            xCircular.Stop() : xCircular.Visible = False
        End Try
    End Function
#End Region

    '显示注释
    Private Function showChart(Optional pOnlyShow As Boolean = False) As HandleResult
        ' With pOnlyShow set (used after the interval changes), no row is fetched and only the
        ' figures are recomputed from the points already plotted.
        If Not pOnlyShow Then
            '获取新数据
            Dim xValue = getNewData()
            If xValue.mResult <> EMHandleResult.handleOK Then
                Return HandleResult.createNotOKResult(xValue.mResult, xValue.mInfo)
            End If

            '添加到曲线中
            xChart.Series("Series1").Points.AddXY(xValue.mValue.mValue1, xValue.mValue.mValue2)
        End If

        '删除最前面的数据
        If xChart.Series("Series1").Points.Count > 500 Then
            ' Only one point is dropped per call, so a series that starts above 500 shrinks back
            ' to 500 one tick at a time.
            xChart.Series("Series1").Points.RemoveAt(0)
        End If

        ' The max and min are taken over all plotted points. Callers wrap this method in a Try, so
        ' a failure here shows in the help label.
        Dim xMax = xChart.Series("Series1").Points.FindMaxByValue("Y1").YValues(0)
        Dim xMin = xChart.Series("Series1").Points.FindMinByValue("Y1").YValues(0)

        '最大值线与注释
        xChart.Annotations("xLineMax").Y = xMax
        ' The labels sit one tenth of the range above their lines. With a max of 120 and a min of
        ' 100, the range is 20, so the max label goes at 122 and the min label at 102.
        xChart.Annotations("xTextMax").Y = xMax + (xMax - xMin) / 10
        xChart.Annotations("xTextMax").X = 0

        '最大值
        xMaxValue.Text = Math.Round(xMax, 2)

        '最小值线与注释
        xChart.Annotations("xLineMin").Y = xMin
        xChart.Annotations("xTextMin").Y = xMin + (xMax - xMin) / 10
        xChart.Annotations("xTextMin").X = 0

        '最小值
        xMinValue.Text = Math.Round(xMin, 2)

        '极差线与注释
        Dim xR = xMax - xMin
        xRValue.Text = Math.Round(xR, 2)

        ' The middle line sits halfway through the range. With a max of 120 and a min of 100, it
        ' is 20 / 2 + 100 = 110.
        Dim xMiddle As Double = xR / 2 + xMin
        xChart.Annotations("xLineMiddle").Y = xMiddle


        '平均
        Dim xAvg = xChart.DataManipulator.Statistics.Mean("Series1")
        xAvgValue.Text = Math.Round(xAvg, 2)

        ' The three-sigma figure uses the sample variance (the True argument) and is only updated
        ' past 10 points; below that, the label keeps its previous text, such as the "---" set by
        ' reset.
        If xChart.Series("Series1").Points.Count > 10 Then
            Dim x3SD = Math.Sqrt(xChart.DataManipulator.Statistics.Variance("Series1", True))
            x3SDValue.Text = Math.Round(3 * x3SD, 2)
        End If

        '数量
        xCountValue.Text = xChart.Series("Series1").Points.Count

        Return HandleResult.mOKResult
    End Function
#End Region

#End Region

#End Region

#Region "控件事件"

    Private Sub UCOneTrend_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        mLoaded = False

        ' Problems inside init surface through initChart's own help message rather than through
        ' this check.
        Dim xResult = init()
        If xResult.mResult <> EMHandleResult.handleOK Then
            xHelp.Text = xResult.mValue
        End If

        Dim xResult1 = run()
        If xResult1.mResult <> EMHandleResult.handleOK Then
            MsgBox("图表启动出现错误：" & xResult1.mValue, MsgBoxStyle.OkOnly, My.Application.Info.Title)
        End If

        mLoaded = True
    End Sub

#Region "启动、暂 停、重置"

    '初始化
    Public Function init() As HandleResult
        ' The agent must exist before initChart calls getHistoryData, and initControl must run
        ' before initChart so that mDataItem is set.
        _DA = New SqlAgent(FMReportTrend.mConnectionManager.mainConnectionString)
        initControl()
        initChart()
        Return HandleResult.mOKResult
    End Function

    '启动
    Public Function run() As HandleResult
        Try
            xTimer1.Start()
        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)
        End Try

        Return HandleResult.mOKResult
    End Function


    '重置
    Public Function reset() As HandleResult
        ' The timer is stopped first so no tick runs while the agent is replaced and the chart
        ' reloads; run restarts it at the end.
        xTimer1.Stop()

        xCountValue.Text = "---"
        xRValue.Text = "---"
        xAvgValue.Text = "---"
        x3SDValue.Text = "---"
        xMaxValue.Text = "---"
        xMinValue.Text = "---"


        showHelp("", EMHandleResult.handleOK)

        If mTrendList IsNot Nothing AndAlso mTrendList.Count > 0 Then
            mTrendList.Clear()
        End If

        ' The old agent is disposed before a new one is made from the shared connection string, so
        ' each reset starts with a fresh agent.
        If _DA IsNot Nothing Then _DA.Dispose()
        _DA = New SqlAgent(FMReportTrend.mConnectionManager.mainConnectionString)

        initChart()

        run()
    End Function

#End Region

    Private Sub xTimer1_Tick(sender As System.Object, e As System.EventArgs) Handles xTimer1.Tick
        Dim xSpan = Date.Now.Subtract(_lastTime)
        ' The check runs before WaitOne, so a tick that is not yet due never touches the lock.
        ' With an interval of 10 and 7 seconds elapsed, the tick does nothing. If the lock is not
        ' free within 400 ms, the tick is skipped.
        If xSpan.TotalSeconds >= xInterval.Value AndAlso _lock.WaitOne(400) Then
            Try

                Dim xResult = showChart()
                If xResult.mResult <> EMHandleResult.handleOK Then
                    showHelp(xResult.mValue, xResult.mResult)
                End If

            Catch ex As Exception
                showHelp("定时器执行错误：" & ex.Message, EMHandleResult.handleFail)
            Finally
                ' Runs even after a failure, so the next attempt waits a full interval and the
                ' next query asks only for rows saved after this moment.
                _lastTime = Date.Now
                _lock.Set()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Releases the shown flag on the shared config item, so panels created afterwards can pick it
    ''' as a default, then drops the agent and list references.
    ''' </summary>
    Private Sub UCOneTrend_Disposed(sender As Object, e As System.EventArgs) Handles MyBase.Disposed
        xTimer1.Stop()
        ' The item shown here is free again for the other panels' defaults.
        If mDataItem IsNot Nothing Then mDataItem.mShowing = False
        If _DA IsNot Nothing Then
            _DA.Dispose()
        End If
        _DA = Nothing

        If mTrendList IsNot Nothing Then
            If mTrendList.Count > 0 Then
                mTrendList.Clear()
            End If

            mTrendList = Nothing
        End If

        mLine = Nothing
        mDataItem = Nothing
    End Sub

    ''' <summary>
    ''' The colour reflects the status: dark red for failure, the caption text colour for success
    ''' and dark orange for any other result.
    ''' </summary>
    Private Sub showHelp(ByVal pMessage As String, ByVal pStatus As EMHandleResult)
        xHelp.Text = pMessage
        Select Case pStatus
            Case EMHandleResult.handleFail
                xHelp.ForeColor = System.Drawing.Color.FromKnownColor(KnownColor.DarkRed)
            Case EMHandleResult.handleOK
                xHelp.ForeColor = System.Drawing.Color.FromKnownColor(KnownColor.ActiveCaptionText)
            Case Else
                xHelp.ForeColor = System.Drawing.Color.FromKnownColor(KnownColor.DarkOrange)
        End Select
    End Sub

    Private Sub xInterval_ValueChanged(sender As System.Object, e As System.EventArgs) Handles xInterval.ValueChanged
        xInterval.Text = CStr(xInterval.Value) & "秒"
        ' A new interval changes both the history window and the sampling step, so the chart is
        ' rebuilt from history, and showChart(True) recomputes the figures without fetching a row.
        ' The lock keeps this from overlapping a tick.
        If mLoaded AndAlso _lock.WaitOne(400) Then
            Try
                '重新显注释
                initChart()

                showChart(True)
            Catch ex As Exception
                showHelp("定时器执行错误：" & ex.Message, EMHandleResult.handleFail)
            Finally
                ' Resetting _lastTime delays the next tick by a full interval after the rebuild.
                _lastTime = Date.Now
                _lock.Set()
            End Try
        End If
    End Sub

#End Region

End Class
