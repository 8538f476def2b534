' A user control that shows one Modbus TCP connection's name, address and port, and flashes send
' and receive lamps for that connection's traffic. On Load, run checks that the caller has set
' mModbusConfig and mProtocol, copies the protocol's GID, fills the labels and subscribes commIO
' to the hub's eCommIO event. Disposed removes that subscription again. commIO drops events for
' other connections, moves to the UI thread, colours the lamps and queues one background reset
' that greys them after about 500 ms.
Imports System.Threading
Imports Lorvinix.ShareModule
Imports BelreMex

Public Class UCModbusComm

    Private Sub UCModbusComm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The HandleResult is discarded, so a missing config or protocol leaves the labels
        ' unfilled and no event bound, without any visible error.
        run()
    End Sub

    '*********************************************************************
    Public mModbusConfig As ConfigModbusTcpServer   '外部传入配置
    Public mProtocol As ModbusProtocolBase          '外部传入协议类
    ''' <summary>
    ''' run overwrites this with the protocol's GID. commIO and commConnectChanged ignore every
    ''' event whose GID differs.
    ''' </summary>
    Public mGID As Guid                             'Comm的GID值,可唯一确认该Comm

    '*********************************************************************
    '* run
    '*********************************************************************
    Private Function run() As HandleResult
        If mModbusConfig Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "协议配置对像未初始化")
        End If

        If mProtocol Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "没有有效协议类，无法解绑事件对像")
        End If

        ' Events are matched by comparing this value with the packet's mCommConfig.mGID, so both
        ' must carry the same GID.
        mGID = mProtocol.mGID

        With mModbusConfig
            Me.xName.Text = .mName
            Me.xIP.Text = .mDeviceAddress
            Me.xPort.Text = .mCommPort

            ' Silver is the idle colour that closeLight2 restores.
            Me.xReceive.BackColor = Color.Silver
            Me.xSend.BackColor = Color.Silver
        End With

        '注册事件
        Return bindEvent()
    End Function

    '*********************************************************************
    '* 绑定事件
    '*********************************************************************
    Private Function bindEvent() As HandleResult
        If mProtocol Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "没有有效协议类，无法绑定事件对像")
        End If

        Try
            ' With no hub event object, nothing is bound but the result is still OK.
            If MyHub.mEvent IsNot Nothing Then
                AddHandler MyHub.mEvent.eCommIO, AddressOf commIO
            End If

        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)
        End Try

        Return HandleResult.mOKResult
    End Function

    '*********************************************************************
    '* 通讯IO事件
    '*********************************************************************
    Private Sub commIO(sender As Object, e As CommIOEventArgs)
        ' The GID test comes before InvokeRequired, so events for other connections are dropped on
        ' the raising thread without being marshalled.
        If e.mPacket.mCommConfig.mGID <> Me.mGID Then Exit Sub

        If InvokeRequired Then
            ' BeginInvoke does not block the raising thread. The call re-enters commIO on the UI
            ' thread, where the GID test simply runs again.
            BeginInvoke(New CommIOEventHandler(AddressOf commIO), sender, e)
        Else
            ' Any other message class changes no colour but still queues a reset below.
            If e.mCommMessageClass = EMCommMessageClass.send Then
                xSend.BackColor = Color.Green
            ElseIf e.mCommMessageClass = EMCommMessageClass.receive Then
                xReceive.BackColor = Color.Green
            ElseIf e.mCommMessageClass = EMCommMessageClass.sendFail Then
                xSend.BackColor = Color.Red
            ElseIf e.mCommMessageClass = EMCommMessageClass.receiveFail Then
                xReceive.BackColor = Color.Red
            End If

            ' Only one reset is queued at a time: closeBusy is set before it is queued. Lamps lit
            ' while it waits are greyed by that same reset, so a lamp can go grey less than 500 ms
            ' after its own event.
            If closeBusy = False Then
                closeBusy = True
                ThreadPool.QueueUserWorkItem(Sub()
                                                 '关闭指示灯
                                                 closeLight()
                                             End Sub)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This flag is set in commIO's UI branch and cleared in closeLight2, so it is only changed on
    ''' the UI thread.
    ''' </summary>
    Private closeBusy As Boolean = False
    Private Sub closeLight()
        ' The wait happens on a thread-pool thread, so the UI stays responsive during the 500 ms.
        Thread.Sleep(500)
        ' The colours must be changed on the UI thread. A control closed in the meantime has no
        ' lamps left to grey.
        Try
            BeginInvoke(New Action(AddressOf closeLight2))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub closeLight2()
        xReceive.BackColor = Color.Silver
        xSend.BackColor = Color.Silver
        ' Clearing the flag after greying lets the next event queue a fresh reset.
        closeBusy = False
    End Sub

    '*********************************************************************
    '* 通讯通道连接状态事件
    '*********************************************************************
    Private Sub commConnectChanged(sender As Object, e As CommConnectChangedArgs)
        ' The GID comes from the event args here, not from a packet.
        If e.mGID <> Me.mGID Then Exit Sub

        If InvokeRequired Then
            BeginInvoke(New EventHandler(Of CommConnectChangedArgs)(AddressOf commConnectChanged), sender, e)
        Else
            If e.mConnected = True Then
                xPort.BackColor = Color.Green
            Else
                xPort.BackColor = Color.Silver
            End If
        End If
    End Sub

    '*********************************************************************
    '* 协议消息通知事件
    '*********************************************************************
    Private Sub protocolMessage(sender As Object, e As MessageEventArgs)
        If InvokeRequired Then
            BeginInvoke(New EventHandler(Of MessageEventArgs)(AddressOf protocolMessage), sender, e)
        End If
    End Sub

    '*********************************************************************
    '* 解绑事件
    '*********************************************************************
    Private Function removeEvent() As HandleResult
        Try
            If MyHub.mEvent IsNot Nothing Then
                RemoveHandler MyHub.mEvent.eCommIO, AddressOf commIO
            End If

        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)
        End Try

        Return HandleResult.mOKResult
    End Function

    ''' <summary>
    ''' Removing the handler stops the hub from calling commIO on a disposed control and from
    ''' holding a reference to it.
    ''' </summary>
    Private Sub UCModbusComm_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        removeEvent()
        mProtocol = Nothing
        mModbusConfig = Nothing
    End Sub


End Class
