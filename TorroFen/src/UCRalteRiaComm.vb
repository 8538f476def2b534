Imports BelreMex
Imports Lorvinix.ShareModule
Imports System.Threading
Public Class UCRalteRiaComm

    Public mRalteRiaConfig As ConfigRalteRia
    Public mProtocol As ProtocolJSW
    Public mGID As Guid

    ''' <summary>
    ''' mRalteRiaConfig and mProtocol must be set before Load. Otherwise run returns an error that
    ''' is ignored here, and the panel stays blank with no handler attached.
    ''' </summary>
    Private Sub UCRalteRiaComm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        run()
    End Sub


    ''' <summary>
    ''' 程序主入口.初始化，调用此方法
    ''' </summary>
    ''' <remarks></remarks>
    Private Function run() As HandleResult
        If mRalteRiaConfig Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "数据对像未赋值")
        End If

        If mProtocol Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "没有有效协议类，无法解绑事件对像")
        Else
            ' commIO keeps only packets whose comm config carries this GID.
            mGID = mProtocol.mGID
        End If


        With mRalteRiaConfig
            xLineCode.Text = .lineCode
            xCommPort.Text = .mCommPort

            xConnected.BackColor = Color.Silver
            xReceive.BackColor = Color.Silver
            xSend.BackColor = Color.Silver


        End With
        Return bindEvent()

    End Function

    Private Function bindEvent() As HandleResult
        If mProtocol Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "没有有效协议类，无法绑定事件对像")
        End If

        Try


            ' If the hub has no event object at load time, no handler is attached and the lights
            ' never change.
            If MyHub.mEvent IsNot Nothing Then
                AddHandler MyHub.mEvent.eCommIO, AddressOf commIO
            End If

        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)

        End Try

        Return HandleResult.mOKResult
    End Function
    Private Sub commIO(sender As Object, e As CommIOEventArgs)
        ' The hub event carries traffic for every device, so filtering first avoids marshalling
        ' other devices' packets to the UI thread.
        If e.mPacket.mCommConfig.mGID <> mGID Then Exit Sub

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() commIO(sender, e))
            Exit Sub
        End If



        If e.mCommMessageClass = EMCommMessageClass.send Then
            xSend.BackColor = Color.Green
        ElseIf e.mCommMessageClass = EMCommMessageClass.receive Then
            xReceive.BackColor = Color.Green
        ElseIf e.mCommMessageClass = EMCommMessageClass.sendFail Then
            xSend.BackColor = Color.Red
        ElseIf e.mCommMessageClass = EMCommMessageClass.receiveFail Then
            xReceive.BackColor = Color.Red
        Else
            ' Values other than the four single classes change no light and schedule no reset.
            Exit Sub
        End If

        ' Only one reset runs at a time: closeBusy is set before it is queued. A light set while a
        ' reset is pending goes off with it, so it may show for less than 500 ms.
        If closeBusy = False Then
            closeBusy = True
            ThreadPool.QueueUserWorkItem(Sub(a) closeLight())
        End If

    End Sub
    Dim closeBusy As Boolean = False
    Private Sub closeLight()
        Thread.Sleep(500)

        ' Colors are reset on the UI thread, and closeBusy is cleared there so the next packet
        ' schedules a new reset. A control closed in the meantime has no lights left to reset.
        Try
            Me.BeginInvoke(New Action(AddressOf closeLight2))
        Catch ex As InvalidOperationException
        End Try

    End Sub
    Private Sub closeLight2()
        xReceive.BackColor = Color.Silver
        xSend.BackColor = Color.Silver
        closeBusy = False
    End Sub
    Private Sub commConnectChanged(ByVal sender As Object, ByVal e As CommConnectChangedArgs)
        If e.mGID <> mGID Then
            Exit Sub
        End If

        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(Of CommConnectChangedArgs)(AddressOf commConnectChanged), sender, e)
            Exit Sub
        End If
        If e.mConnected Then
            xConnected.BackColor = Color.Green
        Else
            xConnected.BackColor = Color.Silver
        End If
    End Sub

    Private Sub protocolMessage(ByVal sender As Object, ByVal e As MessageEventArgs)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New EventHandler(Of MessageEventArgs)(AddressOf protocolMessage), sender, e)
            Exit Sub
        End If

    End Sub

    Private Function removeEvent() As HandleResult
        Try
            If MyHub.mEvent IsNot Nothing Then
                ' Detaching on Disposed keeps the hub from calling into a disposed control.
                RemoveHandler MyHub.mEvent.eCommIO, AddressOf commIO
            End If
        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)
        End Try

        Return HandleResult.mOKResult
    End Function

    Private Sub UCRalteRiaComm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        removeEvent()
        mProtocol = Nothing
        mRalteRiaConfig = Nothing
    End Sub

End Class
