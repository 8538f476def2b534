<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UCOneTrend
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim HorizontalLineAnnotation1 As System.Windows.Forms.DataVisualization.Charting.HorizontalLineAnnotation = New System.Windows.Forms.DataVisualization.Charting.HorizontalLineAnnotation()
        Dim HorizontalLineAnnotation2 As System.Windows.Forms.DataVisualization.Charting.HorizontalLineAnnotation = New System.Windows.Forms.DataVisualization.Charting.HorizontalLineAnnotation()
        Dim HorizontalLineAnnotation3 As System.Windows.Forms.DataVisualization.Charting.HorizontalLineAnnotation = New System.Windows.Forms.DataVisualization.Charting.HorizontalLineAnnotation()
        Dim TextAnnotation1 As System.Windows.Forms.DataVisualization.Charting.TextAnnotation = New System.Windows.Forms.DataVisualization.Charting.TextAnnotation()
        Dim TextAnnotation2 As System.Windows.Forms.DataVisualization.Charting.TextAnnotation = New System.Windows.Forms.DataVisualization.Charting.TextAnnotation()
        Dim ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series1 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Title1 As System.Windows.Forms.DataVisualization.Charting.Title = New System.Windows.Forms.DataVisualization.Charting.Title()
        Dim Title2 As System.Windows.Forms.DataVisualization.Charting.Title = New System.Windows.Forms.DataVisualization.Charting.Title()
        Me.Bar1 = New DevComponents.DotNetBar.Bar()
        Me.xLabLineNo = New DevComponents.DotNetBar.LabelItem()
        Me.xProductLine = New DevComponents.DotNetBar.ComboBoxItem()
        Me.LabelItem3 = New DevComponents.DotNetBar.LabelItem()
        Me.xData = New DevComponents.DotNetBar.ComboBoxItem()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.xInterval = New DevComponents.DotNetBar.SliderItem()
        Me.xHelp = New DevComponents.DotNetBar.LabelItem()
        Me.xCircular = New DevComponents.DotNetBar.CircularProgressItem()
        Me.xChart = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.xTimer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Bar2 = New DevComponents.DotNetBar.Bar()
        Me.LabelItem1 = New DevComponents.DotNetBar.LabelItem()
        Me.xCountValue = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem5 = New DevComponents.DotNetBar.LabelItem()
        Me.xRValue = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem7 = New DevComponents.DotNetBar.LabelItem()
        Me.xAvgValue = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem9 = New DevComponents.DotNetBar.LabelItem()
        Me.x3SDValue = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem11 = New DevComponents.DotNetBar.LabelItem()
        Me.xMaxValue = New DevComponents.DotNetBar.LabelItem()
        Me.LabelItem13 = New DevComponents.DotNetBar.LabelItem()
        Me.xMinValue = New DevComponents.DotNetBar.LabelItem()
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.xChart, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Bar2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Bar1
        '
        Me.Bar1.AntiAlias = True
        Me.Bar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Bar1.Font = New System.Drawing.Font("微软雅黑", 9.0!)
        Me.Bar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.xLabLineNo, Me.xProductLine, Me.LabelItem3, Me.xData, Me.LabelItem2, Me.xInterval, Me.xHelp, Me.xCircular})
        Me.Bar1.Location = New System.Drawing.Point(0, 0)
        Me.Bar1.Name = "Bar1"
        Me.Bar1.Size = New System.Drawing.Size(1172, 28)
        Me.Bar1.Stretch = True
        Me.Bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Metro
        Me.Bar1.TabIndex = 0
        Me.Bar1.TabStop = False
        Me.Bar1.Text = "Bar1"
        '
        'xLabLineNo
        '
        Me.xLabLineNo.Name = "xLabLineNo"
        Me.xLabLineNo.Text = "生产线"
        '
        'xProductLine
        '
        Me.xProductLine.ComboWidth = 100
        Me.xProductLine.DropDownHeight = 110
        Me.xProductLine.ItemHeight = 17
        Me.xProductLine.Name = "xProductLine"
        '
        'LabelItem3
        '
        Me.LabelItem3.Name = "LabelItem3"
        Me.LabelItem3.Text = "数据"
        '
        'xData
        '
        Me.xData.ComboWidth = 220
        Me.xData.DropDownHeight = 230
        Me.xData.ItemHeight = 17
        Me.xData.Name = "xData"
        '
        'LabelItem2
        '
        Me.LabelItem2.BeginGroup = True
        Me.LabelItem2.Name = "LabelItem2"
        Me.LabelItem2.Text = "采样间隔"
        '
        'xInterval
        '
        Me.xInterval.LabelWidth = 50
        Me.xInterval.Maximum = 600
        Me.xInterval.Minimum = 1
        Me.xInterval.Name = "xInterval"
        Me.xInterval.Text = "1秒"
        Me.xInterval.Value = 1
        Me.xInterval.Width = 150
        '
        'xHelp
        '
        Me.xHelp.BeginGroup = True
        Me.xHelp.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.xHelp.Name = "xHelp"
        '
        'xCircular
        '
        Me.xCircular.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far
        Me.xCircular.Name = "xCircular"
        Me.xCircular.Visible = False
        '
        'xChart
        '
        HorizontalLineAnnotation1.AnchorY = 100.0R
        HorizontalLineAnnotation1.ClipToChartArea = "xChartArea"
        HorizontalLineAnnotation1.IsInfinitive = True
        HorizontalLineAnnotation1.LineColor = System.Drawing.Color.DimGray
        HorizontalLineAnnotation1.LineDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Dash
        HorizontalLineAnnotation1.Name = "xLineMax"
        HorizontalLineAnnotation1.YAxisName = "xChartArea\rY"
        HorizontalLineAnnotation2.AnchorY = 40.0R
        HorizontalLineAnnotation2.ClipToChartArea = "xChartArea"
        HorizontalLineAnnotation2.IsInfinitive = True
        HorizontalLineAnnotation2.LineColor = System.Drawing.Color.DimGray
        HorizontalLineAnnotation2.LineDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Dash
        HorizontalLineAnnotation2.Name = "xLineMin"
        HorizontalLineAnnotation2.YAxisName = "xChartArea\rY"
        HorizontalLineAnnotation3.AnchorY = 70.0R
        HorizontalLineAnnotation3.ClipToChartArea = "xChartArea"
        HorizontalLineAnnotation3.IsInfinitive = True
        HorizontalLineAnnotation3.LineColor = System.Drawing.Color.DimGray
        HorizontalLineAnnotation3.LineDashStyle = System.Windows.Forms.DataVisualization.Charting.ChartDashStyle.Dash
        HorizontalLineAnnotation3.Name = "xLineMiddle"
        HorizontalLineAnnotation3.YAxisName = "xChartArea\rY"
        TextAnnotation1.AnchorAlignment = System.Drawing.ContentAlignment.TopCenter
        TextAnnotation1.AnchorY = 80.0R
        TextAnnotation1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        TextAnnotation1.ForeColor = System.Drawing.Color.MediumBlue
        TextAnnotation1.Name = "xTextMax"
        TextAnnotation1.Text = "最大值"
        TextAnnotation1.X = 0.0R
        TextAnnotation1.Y = 90.0R
        TextAnnotation1.YAxisName = "xChartArea\rY"
        TextAnnotation2.AnchorAlignment = System.Drawing.ContentAlignment.MiddleCenter
        TextAnnotation2.AnchorY = 30.0R
        TextAnnotation2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        TextAnnotation2.ForeColor = System.Drawing.Color.MediumBlue
        TextAnnotation2.IsSizeAlwaysRelative = False
        TextAnnotation2.Name = "xTextMin"
        TextAnnotation2.Text = "最小值"
        TextAnnotation2.YAxisName = "xChartArea\rY"
        Me.xChart.Annotations.Add(HorizontalLineAnnotation1)
        Me.xChart.Annotations.Add(HorizontalLineAnnotation2)
        Me.xChart.Annotations.Add(HorizontalLineAnnotation3)
        Me.xChart.Annotations.Add(TextAnnotation1)
        Me.xChart.Annotations.Add(TextAnnotation2)
        ChartArea1.AxisX.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Seconds
        ChartArea1.AxisX.IsStartedFromZero = False
        ChartArea1.AxisX.LabelStyle.Format = "HH:mm:ss"
        ChartArea1.AxisX.LabelStyle.Interval = 0.0R
        ChartArea1.AxisX.LabelStyle.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Seconds
        ChartArea1.AxisX.MajorGrid.Enabled = False
        ChartArea1.AxisX.MajorTickMark.Interval = 0.0R
        ChartArea1.AxisX.MajorTickMark.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Seconds
        ChartArea1.AxisX.MinorTickMark.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Seconds
        ChartArea1.AxisY.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Number
        ChartArea1.AxisY.IsStartedFromZero = False
        ChartArea1.AxisY.MajorGrid.Enabled = False
        ChartArea1.Name = "xChartArea"
        Me.xChart.ChartAreas.Add(ChartArea1)
        Me.xChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.xChart.Location = New System.Drawing.Point(0, 28)
        Me.xChart.Name = "xChart"
        Me.xChart.Palette = System.Windows.Forms.DataVisualization.Charting.ChartColorPalette.SeaGreen
        Series1.ChartArea = "xChartArea"
        Series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series1.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Series1.IsVisibleInLegend = False
        Series1.Name = "Series1"
        Series1.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.Time
        Series1.YValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.Single
        Me.xChart.Series.Add(Series1)
        Me.xChart.Size = New System.Drawing.Size(1172, 253)
        Me.xChart.TabIndex = 1
        Me.xChart.Text = "Chart1"
        Title1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Title1.Name = "xTitleTop"
        Title1.Text = "No.32 副原料送料机1 供给量"
        Title2.Alignment = System.Drawing.ContentAlignment.MiddleLeft
        Title2.DockedToChartArea = "xChartArea"
        Title2.Docking = System.Windows.Forms.DataVisualization.Charting.Docking.Bottom
        Title2.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!)
        Title2.IsDockedInsideChartArea = False
        Title2.Name = "xTitleBottom"
        Title2.Text = "N=0.0 R=0.0 AVR=0.0 3σ=0.0 MAX=0.0  MIN=0.0"
        Title2.Visible = False
        Me.xChart.Titles.Add(Title1)
        Me.xChart.Titles.Add(Title2)
        '
        'xTimer1
        '
        Me.xTimer1.Interval = 1000
        '
        'Bar2
        '
        Me.Bar2.AccessibleDescription = "Bar2 (Bar2)"
        Me.Bar2.AccessibleName = "Bar2"
        Me.Bar2.AccessibleRole = System.Windows.Forms.AccessibleRole.ToolBar
        Me.Bar2.AntiAlias = True
        Me.Bar2.BackColor = System.Drawing.Color.MediumTurquoise
        Me.Bar2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Bar2.Font = New System.Drawing.Font("微软雅黑", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.World)
        Me.Bar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem1, Me.xCountValue, Me.LabelItem5, Me.xRValue, Me.LabelItem7, Me.xAvgValue, Me.LabelItem9, Me.x3SDValue, Me.LabelItem11, Me.xMaxValue, Me.LabelItem13, Me.xMinValue})
        Me.Bar2.Location = New System.Drawing.Point(0, 281)
        Me.Bar2.Name = "Bar2"
        Me.Bar2.RoundCorners = False
        Me.Bar2.Size = New System.Drawing.Size(1172, 22)
        Me.Bar2.Stretch = True
        Me.Bar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Metro
        Me.Bar2.TabIndex = 2
        Me.Bar2.TabStop = False
        Me.Bar2.Text = "Bar2"
        '
        'LabelItem1
        '
        Me.LabelItem1.Name = "LabelItem1"
        Me.LabelItem1.Text = "N="
        '
        'xCountValue
        '
        Me.xCountValue.Name = "xCountValue"
        Me.xCountValue.Text = "---"
        Me.xCountValue.Width = 80
        '
        'LabelItem5
        '
        Me.LabelItem5.Name = "LabelItem5"
        Me.LabelItem5.Text = "R="
        '
        'xRValue
        '
        Me.xRValue.Name = "xRValue"
        Me.xRValue.Text = "---"
        Me.xRValue.Width = 80
        '
        'LabelItem7
        '
        Me.LabelItem7.Name = "LabelItem7"
        Me.LabelItem7.Text = "AVG="
        '
        'xAvgValue
        '
        Me.xAvgValue.Name = "xAvgValue"
        Me.xAvgValue.Text = "---"
        Me.xAvgValue.Width = 80
        '
        'LabelItem9
        '
        Me.LabelItem9.Name = "LabelItem9"
        Me.LabelItem9.Text = "3σ="
        '
        'x3SDValue
        '
        Me.x3SDValue.Name = "x3SDValue"
        Me.x3SDValue.Text = "---"
        Me.x3SDValue.Width = 80
        '
        'LabelItem11
        '
        Me.LabelItem11.Name = "LabelItem11"
        Me.LabelItem11.Text = "MAX="
        '
        'xMaxValue
        '
        Me.xMaxValue.Name = "xMaxValue"
        Me.xMaxValue.Text = "---"
        Me.xMaxValue.Width = 80
        '
        'LabelItem13
        '
        Me.LabelItem13.Name = "LabelItem13"
        Me.LabelItem13.Text = "MIN="
        '
        'xMinValue
        '
        Me.xMinValue.Name = "xMinValue"
        Me.xMinValue.Text = "---"
        Me.xMinValue.Width = 80
        '
        'UCOneTrend
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.xChart)
        Me.Controls.Add(Me.Bar2)
        Me.Controls.Add(Me.Bar1)
        Me.Name = "UCOneTrend"
        Me.Size = New System.Drawing.Size(1172, 303)
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.xChart, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Bar2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Bar1 As DevComponents.DotNetBar.Bar
    Friend WithEvents xLabLineNo As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xProductLine As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents LabelItem3 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xData As DevComponents.DotNetBar.ComboBoxItem
    Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xInterval As DevComponents.DotNetBar.SliderItem
    Friend WithEvents xChart As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents xTimer1 As System.Windows.Forms.Timer
    Friend WithEvents xHelp As DevComponents.DotNetBar.LabelItem
    Friend WithEvents Bar2 As DevComponents.DotNetBar.Bar
    Friend WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xCountValue As DevComponents.DotNetBar.LabelItem
    Friend WithEvents LabelItem5 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xRValue As DevComponents.DotNetBar.LabelItem
    Friend WithEvents LabelItem7 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xAvgValue As DevComponents.DotNetBar.LabelItem
    Friend WithEvents LabelItem9 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents x3SDValue As DevComponents.DotNetBar.LabelItem
    Friend WithEvents LabelItem11 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xMaxValue As DevComponents.DotNetBar.LabelItem
    Friend WithEvents LabelItem13 As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xMinValue As DevComponents.DotNetBar.LabelItem
    Friend WithEvents xCircular As DevComponents.DotNetBar.CircularProgressItem

End Class
