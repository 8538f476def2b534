' Main form of the data gateway. At load it reads the line configuration from ComListConfig.js,
' builds a shared holding-register table from it, starts the Modbus export, starts one ProtocolJSW
' per configured line, and adds a status control for each export and each line. run fixes the
' startup order, and the first failing step stops the chain and makes Load exit the application.
' Protocol events arrive off the UI thread and are re-posted to it; there, MessageReceived copies
' a line's values into its registers. MyHub holds the shared state: the config list, the register
' DataStore, the test-value flag and the running protocols.
Imports System.Text
Imports System.Diagnostics
Imports Lorvinix.ShareModule
Imports Modbus.Device
Imports Modbus.Data
Imports Modbus
Imports Lorvinix.DBProxy
Imports BelreMex
Imports DevComponents.DotNetBar

Public Class FMShow

    ''' <summary>
    ''' Called by createData once the config list is loaded, this builds the initial register image
    ''' from every config. It fails only when the config list is empty or the DataStore is missing.
    ''' </summary>
    Private Function initModbusData() As HandleResult
        If MyHub.mSanJinConfigData Is Nothing OrElse MyHub.mSanJinConfigData.Count <= 0 Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "未初始化华远配置数据，无法初始化Modbus")
        End If

        If MyHub.mModbusData Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "未初始化Modbus对像，无法初始化Modbus数据表")
        End If
        For Each pRalteRia As KeyValuePair(Of String, ConfigRalteRia) In MyHub.mSanJinConfigData
            Dim pConfig As ConfigRalteRia = pRalteRia.Value

            If pConfig.mDataConfig IsNot Nothing AndAlso pConfig.mDataConfig.Count > 0 Then
                ' pUShort(1000) has 1001 elements, so each config with rows appends 1001 zero
                ' words; two such configs add 2002. The rows of all configs index into this one
                ' shared table by mModbusAddress.
                Dim pUShort(1000) As UShort
                For Each pVal As UShort In pUShort
                    MyHub.mModbusData.HoldingRegisters.Add(pVal)
                Next
                ' If the read lock is not taken within three seconds, this config's words stay
                ' zero and the loop moves on; the method still returns OK.
                If pConfig.mRWLock.TryEnterReadLock(3000) Then
                    Try
                        For Each pRow As ConfigRalteRiaCommItem In pConfig.mDataConfig
                            Dim pUIntDatas() As UShort = getUintsByDataType(pRow)
                            If pUIntDatas.Count > 0 Then
                                For i As Integer = 0 To pUIntDatas.Count - 1
                                    ' Each word replaces the zero at its address, as in
                                    ' updateModbusData, so rows in any order keep their places.
                                    MyHub.mModbusData.HoldingRegisters(pRow.mModbusAddress + i) = pUIntDatas(i)

                                Next
                            End If
                        Next
                    Finally
                        pConfig.mRWLock.ExitReadLock()
                    End Try

                End If
            End If
        Next

        Return HandleResult.mOKResult
    End Function

    ''' <summary>
    ''' Takes the test value when MyHub.mUseTestValue is set and the live value otherwise, with an
    ''' empty value counting as zero. It converts that value to the row's data type and splits it
    ''' into register words through ModbusBinaryConverter.
    ''' </summary>
    Function getUintsByDataType(pRow As ConfigRalteRiaCommItem) As UShort()
        Dim pVal As Object
        If MyHub.mUseTestValue Then
            pVal = pRow.mTestValue.GetValueOrDefault(0D)
        Else
            pVal = pRow.mValue.GetValueOrDefault(0D)
        End If
        Select Case pRow.mDataType
            ' Convert rounds fractions to the nearest even integer, so 99.5 becomes 100 and 98.5
            ' becomes 98; values that round outside the target range throw OverflowException.
            Case EMModubsDataType.Int16
                Return ModbusBinaryConverter.GetUInts(Convert.ToInt16(pVal))
            Case EMModubsDataType.UInt16
                Return ModbusBinaryConverter.GetUInts(Convert.ToUInt16(pVal))
            Case EMModubsDataType.Int32
                Return ModbusBinaryConverter.GetUInts(Convert.ToInt32(pVal))
            Case EMModubsDataType.UInt32
                Return ModbusBinaryConverter.GetUInts(Convert.ToUInt32(pVal))
            Case EMModubsDataType.Float
                Return ModbusBinaryConverter.GetUInts(Convert.ToSingle(pVal))
            Case EMModubsDataType.Double
                Return ModbusBinaryConverter.GetUInts(Convert.ToDouble(pVal))
            ' An unsupported type throws instead of returning an empty array, so callers get an
            ' exception rather than a silently skipped row.
            Case Else
                Throw New Exception("当前不支持的数据类型")
        End Select

    End Function

    ''' <summary>
    ''' Rewrites the registers of one config, whose key must exist in MyHub.mSanJinConfigData or the
    ''' indexer throws. MessageReceived calls it after a line delivers data, and the test switch
    ''' calls it for every key. It returns the fail result without touching any register when the
    ''' config has no rows or its read lock is not taken within one second.
    ''' </summary>
    Private Function updateModbusData(pUpdateKey As String) As HandleResult

        If MyHub.mSanJinConfigData Is Nothing OrElse MyHub.mSanJinConfigData.Count <= 0 Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "华远配置数据丢失，无法更新Modbus")
        End If

        If MyHub.mModbusData Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "Modbus对像丢失，无法更新Modbus数据表")
        End If

        Dim pConfig As ConfigRalteRia = MyHub.mSanJinConfigData(pUpdateKey)


        If pConfig.mRWLock.TryEnterReadLock(1000) Then
            Try
                If pConfig.mDataConfig Is Nothing OrElse pConfig.mDataConfig.Count <= 0 Then
                    Return HandleResult.mFailResult
                End If

                For Each pRow As ConfigRalteRiaCommItem In pConfig.mDataConfig
                    If MyHub.mUseTestValue Then
                        ' In test mode the test value is copied into mValue, so the row's live
                        ' field holds what is being exported.
                        pRow.mValue = pRow.mTestValue
                    End If
                    Dim pUIntDatas() As UShort = getUintsByDataType(pRow)
                    If pUIntDatas.Count > 0 Then
                        For i As Integer = 0 To pUIntDatas.Count - 1
                            ' Words past the end of the table are dropped.
                            If pRow.mModbusAddress + i < MyHub.mModbusData.HoldingRegisters.Count Then
                                MyHub.mModbusData.HoldingRegisters(pRow.mModbusAddress + i) = pUIntDatas(i)
                            End If
                        Next
                    End If
                Next

                Return HandleResult.mOKResult
            Finally
                pConfig.mRWLock.ExitReadLock()
            End Try
        Else
            Return HandleResult.mFailResult
        End If

    End Function
    ''' <summary>
    ''' Replaces any running protocols with a fresh set, one per config: each is built, initialised,
    ''' wired to this form's handlers and run. A config whose init or run fails is logged and left
    ''' out, and the method returns OK even if every config was skipped.
    ''' </summary>
    Private Function startTorroFen() As HandleResult
        If MyHub.mSanJinConfigData Is Nothing OrElse MyHub.mSanJinConfigData.Count <= 0 Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "未初始化华远配置数据，无法初始化Modbus")
        End If


        If MyHub.mRalteRiaProtocolList IsNot Nothing AndAlso MyHub.mRalteRiaProtocolList.Count > 0 Then
            For Each pItem As KeyValuePair(Of String, ProtocolJSW) In MyHub.mRalteRiaProtocolList
                ' Old protocols are disposed before the list is rebuilt, so a second call leaves
                ' no earlier protocol running.
                pItem.Value.Dispose()
            Next
            MyHub.mRalteRiaProtocolList.Clear()


        End If

        MyHub.mRalteRiaProtocolList = New Dictionary(Of String, ProtocolJSW)

        ' Walking the list backwards pairs with Top docking in createRalteRiaUC: WinForms places
        ' the control added last highest, so the panels read in list order from the top.
        ' Keys(pIndex) and Values(pIndex) share the index, so each protocol is stored under its
        ' own config's key.
        For pIndex As Integer = MyHub.mSanJinConfigData.Count - 1 To 0 Step -1
            Dim pRalteria As ConfigRalteRia = MyHub.mSanJinConfigData.Values(pIndex)
            Dim pProtocol As New ProtocolJSW(pRalteria)
            Dim pHandle As HandleResult = pProtocol.init()
            If pHandle.mResult <> EMHandleResult.handleOK Then
                MyHub.mLogHelper.writerDebug(pHandle.mValue, TraceEventType.Warning)
                Continue For
            End If

            ' Handlers are attached before run, so events raised as soon as the protocol starts
            ' reach this form.
            AddHandler pProtocol.eMessageNotReceived, AddressOf MessageNotReceived
            AddHandler pProtocol.eMessageReceived, AddressOf MessageReceived
            AddHandler pProtocol.eSendData, AddressOf MessageSend
            AddHandler pProtocol.eMessage, AddressOf protocolMessage

            pHandle = pProtocol.run()
            If pHandle.mResult <> EMHandleResult.handleOK Then
                MyHub.mLogHelper.writerDebug(pHandle.mValue, TraceEventType.Warning)
                ' Its port and event handlers are released with it.
                pProtocol.Dispose()
                Continue For
            End If

            ' Only protocols that passed both init and run are listed and get a status control.
            MyHub.mRalteRiaProtocolList.Add(MyHub.mSanJinConfigData.Keys(pIndex), pProtocol)

            createRalteRiaUC(pRalteria, pProtocol)


        Next

        Return HandleResult.mOKResult

    End Function
    ''' <summary>
    ''' Gives each running line a status control in Panel1; Top docking stacks them as described in
    ''' startTorroFen.
    ''' </summary>
    Private Sub createRalteRiaUC(pRalteRiaConfig As ConfigRalteRia, pProtocol As ProtocolJSW)
        Dim p As New UCRalteRiaComm
        p.mRalteRiaConfig = pRalteRiaConfig
        p.mProtocol = pProtocol
        p.Dock = DockStyle.Top
        xSplitContainer.Panel1.Controls.Add(p)
    End Sub

    ''' <summary>
    ''' Does the same for each Modbus server in Panel2; pProtocol is Nothing when run found no
    ''' protocol with the config's GID.
    ''' </summary>
    Private Sub createModbusUC(pModbusConfig As ConfigModbusTcpServer, pProtocol As ModbusProtocolBase)
        Dim p As New UCModbusComm
        p.mModbusConfig = pModbusConfig
        p.mProtocol = pProtocol
        p.Dock = DockStyle.Top
        xSplitContainer.Panel2.Controls.Add(p)
    End Sub


    ''' <summary>
    ''' Each protocol handler re-posts itself with BeginInvoke when called off the UI thread and
    ''' does its work there. This handler and the send and message handlers do nothing once on the
    ''' UI thread.
    ''' </summary>
    Private Sub MessageNotReceived(ByVal sender As ProtocolBase, ByVal e As ProtocolErrorDataEventArgs)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New InstrumentMessageNotReceiveEventHandler(AddressOf MessageNotReceived), sender, e)
            Exit Sub
        End If

    End Sub

    Private Sub MessageReceived(ByVal sender As Object, ByVal e As ProtocolDataEventArgs)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New InstrumentMessageReceivedEventHandler(AddressOf MessageReceived), sender, e)
            Exit Sub
        End If

        ' Running on the UI thread keeps these register writes serialised with the test switch's
        ' writes. The event's lineCode serves as the key into MyHub.mSanJinConfigData.
        Call updateModbusData(e.mConfig.lineCode)

    End Sub

    Private Sub MessageSend(ByVal sender As Object, ByVal e As SendEventArgs)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(Of SendEventArgs)(AddressOf MessageSend), sender, e)
            Exit Sub
        End If
    End Sub

    Private Sub protocolMessage(ByVal sender As Object, ByVal e As MessageEventArgs)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(Of MessageEventArgs)(AddressOf protocolMessage), sender, e)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Writes a sample config with two rows to ComListConfig.js, the file createData reads at
    ''' startup, keyed by its lineCode.
    ''' </summary>
    Private Sub xTestWrite_Click(sender As Object, e As EventArgs)
        Dim pRalteRia As New ConfigRalteRia
        pRalteRia.baudRate = 9600
        pRalteRia.dataBits = 8
        pRalteRia.mDeviceAddress = 1
        pRalteRia.mCommPort = "COM1"
        pRalteRia.flowCtrl = System.IO.Ports.Handshake.None
        pRalteRia.mIntervalMSecond = 500
        pRalteRia.lineCode = "2#"
        pRalteRia.parity = System.IO.Ports.Parity.Odd
        pRalteRia.mProtocolType = 1
        pRalteRia.mRetry = 1
        pRalteRia.stopBits = System.IO.Ports.StopBits.One

        Dim pRow As New ConfigRalteRiaCommItem
        pRow.controlType = "4"
        pRow.dataAddress = "0340"
        pRow.mUnit = "DEG"
        pRow.mTitle = "CYLINDER 2  TEMP."

        pRow.mDataType = EMModubsDataType.Float
        pRow.mModbusAddress = 1
        pRow.mTestValue = 99.9

        pRalteRia.mDataConfig.Add(pRow)

        Dim pRow1 As New ConfigRalteRiaCommItem
        pRow1.controlType = "4"
        pRow1.dataAddress = "0342"
        pRow1.mUnit = "DEG"
        pRow1.mTitle = "CYLINDER 3  TEMP."

        pRow1.mDataType = EMModubsDataType.UInt16
        pRow1.mModbusAddress = 3
        pRow1.mTestValue = 99

        pRalteRia.mDataConfig.Add(pRow1)

        Dim pHandle As HandleResult(Of String) = ConfigJSONBase(Of ConfigRalteRia).writeSortedList(New SortedList(Of String, ConfigRalteRia) From {{pRalteRia.lineCode, pRalteRia}}, "ComListConfig.js")
        If pHandle.mResult = EMHandleResult.handleOK Then
            MsgBox("成功写入文件")
        Else
            MsgBox(pHandle.mValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads the same file back and shows the first row's dataAddress for entry "2#"; the indexer
    ''' throws if that key is absent.
    ''' </summary>
    Private Sub xTestRead_Click(sender As Object, e As EventArgs)
        Dim pHandle As HandleInfoResult(Of SortedList(Of String, ConfigRalteRia)) = ConfigJSONBase(Of ConfigRalteRia).readSortedList("ComListConfig.js")
        If pHandle.mResult = EMHandleResult.handleOK Then
            MsgBox("第一个数据位" & pHandle.mValue("2#").mDataConfig(0).dataAddress)
        Else
            MsgBox(pHandle.mInfo)
        End If

    End Sub

    Private Sub ButtonItem1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ButtonItem2_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Registers the form with the hub and raises the whole process to High priority before
    ''' startup. Any startup failure is logged, shown in the help label and in a message box, and
    ''' then the application exits.
    ''' </summary>
    Private Sub FMShow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Office2007ColorTable = DevComponents.DotNetBar.Rendering.eOffice2007ColorScheme.Silver
        MyHub.mMainForm = Me
        System.Diagnostics.Process.GetCurrentProcess().PriorityClass = ProcessPriorityClass.High

        Dim pHandle As HandleResult = run()

        If pHandle.mResult <> EMHandleResult.handleOK Then
            MyHub.mLogHelper.writerDebug("系统启动失败:" & pHandle.mValue, TraceEventType.Warning)
            showHelp("系统启动失败:" & pHandle.mValue)
            MsgBox("系统启动失败:" & pHandle.mValue)
            Application.Exit()
            Exit Sub
        End If

        showHelp("系统启动完成...")

    End Sub

    ''' <summary>
    ''' Each step returns the first non-OK result, so no later step runs after a failure. createData
    ''' precedes _modbusExport.run, so the DataStore and its initial values exist before the export
    ''' runs, and the line protocols start only after it.
    ''' </summary>
    Private Function run() As HandleResult
        xSwitchUseTest.Visible = False
        Dim pHandle As HandleResult = MyHub.init
        If pHandle.mResult <> EMHandleResult.handleOK Then
            Return pHandle.getSelf
        End If

        _modbusExport = New ModbusExport
        Dim pHandleModbus As HandleResult = _modbusExport.init
        If pHandleModbus.mResult <> EMHandleResult.handleOK Then
            Return pHandleModbus.getSelf
        End If

        Dim pHandleCreate As HandleResult = createData()
        If pHandleCreate.mResult <> EMHandleResult.handleOK Then
            Return pHandleCreate.getSelf
        End If

        Dim pHandleRun As HandleResult = _modbusExport.run
        If pHandleRun.mResult <> EMHandleResult.handleOK Then
            Return pHandleRun.getSelf
        End If

        For Each pConfig As ConfigModbusServer In _modbusExport.mCommConfigList
            ' The switch, hidden until the server's settings are read, shows unless they disable
            ' test values.
            xSwitchUseTest.Visible = Not pConfig.mDisableTestValue
            ' The protocol is matched by GID, and Find gives Nothing when none matches. With
            ' several servers, the last one in the list decides whether the switch is visible.
            createModbusUC(pConfig, _modbusExport.mProtocolList.Find(Function(p) p.mGID = pConfig.mGID))
        Next

        ' The export is published to the hub only after it runs and its controls exist.
        MyHub.mModbusExport = _modbusExport

        Dim pHandleR As HandleResult = startTorroFen()
        If pHandleR.mResult <> EMHandleResult.handleOK Then
            Return pHandleR.getSelf
        End If

        Dim pHandleMy As HandleResult = MyHub.run
        If pHandleMy.mResult <> EMHandleResult.handleOK Then
            Return pHandleMy.getSelf
        End If

        Return HandleResult.mOKResult
    End Function

    ''' <summary>
    ''' Callable from any thread: off the UI thread it re-posts itself, so the label is only ever
    ''' set on the UI thread.
    ''' </summary>
    Public Sub showHelp(pMessage As String)
        If Me.InvokeRequired Then
            Dim p As System.Action(Of String) = AddressOf showHelp
            Me.BeginInvoke(p, pMessage)
            Exit Sub
        End If
        xLabHelp.Text = pMessage
    End Sub

    Private _modbusExport As ModbusExport


    ''' <summary>
    ''' Disposes the export this form created and clears the field.
    ''' </summary>
    Private Sub FMShow_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If _modbusExport IsNot Nothing Then
            _modbusExport.Dispose()
        End If
        _modbusExport = Nothing
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)

        Dim pUInts1 = ModbusBinaryConverter.GetUInts(99.99)
        Dim pUInts2 = ModbusBinaryConverter.GetUInts(99.99F)


    End Sub

    Public Sub New()
        Me.EnableGlass = False
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' 创建模拟数条据
    ''' </summary>
    Private Function createData() As HandleResult
        ' Each call starts a fresh, empty DataStore, replacing any earlier register table held by
        ' MyHub.
        MyHub.mModbusData = New Modbus.Data.DataStore

        ' On a read failure the reader's result code and info text are passed back, and the config
        ' list in MyHub is left unchanged.
        Dim pHandle As HandleInfoResult(Of SortedList(Of String, ConfigRalteRia)) = ConfigJSONBase(Of ConfigRalteRia).readSortedList("ComListConfig.js")
        If pHandle.mResult = EMHandleResult.handleOK Then
            MyHub.mSanJinConfigData = pHandle.mValue
        Else
            Return HandleResult.createNotOKResult(pHandle.mResult, pHandle.mInfo)
        End If

        Return initModbusData()
    End Function

    ''' <summary>
    ''' BitConverter returns bytes in the machine's byte order: four bytes for a Single and two for
    ''' a UInt16, low byte first on little-endian hardware.
    ''' </summary>
    Public Shared Function GetBytes(ByVal pSingle As Single) As Byte()
        Return BitConverter.GetBytes(pSingle)
    End Function
    Public Shared Function GetBytes(ByVal pUInt16 As UInt16) As Byte()
        Return BitConverter.GetBytes(pUInt16)
    End Function

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

    End Sub

    ''' <summary>
    ''' Closing by the user or an owner form only hides the window. Closes from Application.Exit,
    ''' system shutdown or the task manager pass through, so xExitApp still ends the program.
    ''' </summary>
    Private Sub FMShow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.FormOwnerClosing OrElse e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            MsgBox("界面关闭后，软件并没有退出，如要退出软件，请在状态栏右键点图标执行退出")
        End If
    End Sub

    Private Sub xShowMainForm_Click(sender As Object, e As EventArgs) Handles xShowMainForm.Click
        If Me.Visible Then
            Me.Hide()
        Else
            Me.Show()
        End If
    End Sub

    ''' <summary>
    ''' The caption is reset each time the menu opens, to match whether the form is currently shown.
    ''' </summary>
    Private Sub xMenuStrip_Opened(sender As Object, e As EventArgs) Handles xMenuStrip.Opened
        If Me.Visible Then
            xShowMainForm.Text = "隐藏主窗体"
        Else
            xShowMainForm.Text = "显示主窗体"
        End If
    End Sub

    Private Sub xRestart_Click(sender As Object, e As EventArgs) Handles xRestart.Click
        Application.Restart()
    End Sub

    ''' <summary>
    ''' Reached only by closes that FormClosing did not cancel; the hub then disposes its resources.
    ''' </summary>
    Private Sub FMShow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        MyHub.disposeAll()
    End Sub

    ''' <summary>
    ''' Serves both the tray exit item and xClose, and asks for confirmation because exiting stops
    ''' both line polling and the Modbus export.
    ''' </summary>
    Private Sub xExitApp_Click(sender As Object, e As EventArgs) Handles xExitApp.Click, xClose.Click
        If MsgBox("退出后数据采集通讯和Modbus通讯将中断!确定要退出程序吗？", MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Changing the switch rewrites every config's registers at once instead of waiting for each
    ''' line's next message. In test mode the copied test values remain in mValue after the switch
    ''' is turned off, until mValue is next set.
    ''' </summary>
    Private Sub xSwitchUseTest_ValueChanged(sender As Object, e As EventArgs) Handles xSwitchUseTest.ValueChanged
        MyHub.mUseTestValue = xSwitchUseTest.Value
        For Each pKey As String In MyHub.mSanJinConfigData.Keys
            updateModbusData(pKey)
        Next
    End Sub
End Class
