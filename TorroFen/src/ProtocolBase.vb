' Acts as the base for a serial-style protocol poller, with a 50 ms timer driving it. Each tick
' calls heartBeatBegin, which holds the patrol mutex while it checks for an outstanding sent
' command (waiting, resending or timing it out through clearSentCommand). It then limits heartBeat
' to once per cycleInterval. Requests queued on gauges go out through sendWaitCommand and
' patrolWaitCommand under the same mutex, so beats and requests never overlap. The outstanding
' command lives in _SentCommandData behind _lockSentCommandData, and the waiting gauge lives in
' _WaitGauge. init clears the halt flag, run starts the timer, and Dispose halts before releasing
' the timer and the adapter.
Imports BelreMex

Public MustInherit Class ProtocolBase
  Implements Lorvinix.ShareModule.ILifecycle.ISoldier
  Implements IProtocolRequest
  ''' <summary>
  ''' Created by run with a 50 ms period; closeTimer detaches it and drops the reference, so a
  ''' halted instance needs run again to tick.
  ''' </summary>
  Protected xCycleTimerCtrl As Timers.Timer
  Protected _ReceivedBuffer As New List(Of Byte)
  Protected _GaugeEnumerator As System.Collections.IEnumerator
  Protected _GaugeCount As Integer = 1
  ''' <summary>
  ''' Serializes heartbeat ticks with sendWaitCommand, so only one of them at a time inspects the
  ''' outstanding command and sends through the adapter.
  ''' </summary>
  Protected _MutexPatrol As New Threading.Mutex

  Public Event eSendData As EventHandler(Of SendEventArgs)
  Public Event eMessage As EventHandler(Of MessageEventArgs)
  ''' <summary>
  ''' Nothing on an Integer field is 0; mAddress exposes this value.
  ''' </summary>
  Public mCIUAddress As Integer = Nothing
  Protected _viaCIU As Boolean
  Public mAutoPatrol As Boolean

  Protected _CIUWaitSecond As Integer = 60   '寻找气象仪默认等1分钟。
  Protected _gaugeWaitSecond As Integer = 5  '寻找仪表默认超时5秒。
  ''' <summary>
  ''' The count includes the first timeout. Timeouts one and two resend the same packet, and the
  ''' third reaches 3 and gives the command up.
  ''' </summary>
  Protected _tryCountMax As Integer = 3  '最多3次询问仪表超时，则超时处理

  Private _WaitGauge As GaugeBase
  Protected _lockWaitGauge As New Threading.Mutex
  Public mPriorityGauge As GaugeBase

  Protected _RWLockCommand As Threading.ReaderWriterLock
  ''' <summary>
  ''' Created lazily on first access; patrolWaitCommand takes its writer lock when this protocol is
  ''' the request object, and Dispose uses it as a barrier.
  ''' </summary>
  Public ReadOnly Property mRWLockWaitCommand As Threading.ReaderWriterLock Implements IProtocolRequest.mRWLockWaitCommand
    Get
      If _RWLockCommand Is Nothing Then
        _RWLockCommand = New System.Threading.ReaderWriterLock
      End If

      Return _RWLockCommand
    End Get
  End Property

  Protected _WaitCommand As PacketProtocolBase
  Public Property mWaitCommandQueue As PacketProtocolBase Implements IProtocolRequest.mWaitCommandQueue
    Get
      Return _WaitCommand
    End Get
    Set(ByVal value As PacketProtocolBase)
      _WaitCommand = value
    End Set
  End Property
  Public mRalteRiaConfig As ConfigRalteRia

  Protected _connectCIUTryCount As Integer = 0  '尝试连接仪表计数
  Private _CIUFound As Boolean = True
  ''' <summary>
  '''气象仪是否已连接的属性，如果开始便连接，则能够编程正确
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>这个属性的作用比较重要，气象仪离线时，不会发心跳命令，当气象仪上线后，在心跳事件中，
  ''' 一旦获得正确的命令返回信息，便将它设置为True，从而定位气象仪已上线，恢复心跳，恢复其它状态记录等
  ''' </remarks>
  Public Property mCIUFound As Boolean
    Get
      Return _CIUFound
    End Get
    Set(ByVal value As Boolean)
      ' The try counter is reset only on the offline-to-online transition, not when True is
      ' written repeatedly.
      If value = True AndAlso _CIUFound = False Then
        _connectCIUTryCount = 0
      End If
      _CIUFound = value

    End Set
  End Property
  Public Sub clearWaitGauge()
    ' If the lock is not obtained within one second, nothing is cleared.
    If _lockWaitGauge.WaitOne(1000, False) Then
      Try
        If mWaitGauge IsNot Nothing Then
          ' The gauge's queued command is dropped before the reference, so that gauge will not be
          ' sent again by patrolWaitCommand until something queues a new command.
          mWaitGauge.mWaitCommandQueue = Nothing
        End If
        mWaitGauge = Nothing  '由于C协议的问题，必须等待这个包发送完才可以进行下一能包发送，所以只能在C发送成功才能发送下一个
      Finally
        _lockWaitGauge.ReleaseMutex()
      End Try
    End If
  End Sub
  ''' <summary>
  ''' 等待命令仪表
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>当所有等待仪表全部取得数据时，仪表都处于已取得数据状态，此时进行仪表遍历时，每台仪表的反应时间设置为0秒
  ''' 所以可以实现不block进行数据循环。</remarks>
  Protected Property mWaitGauge As GaugeBase
    Get
      Return Me._WaitGauge
    End Get
    Set(ByVal value As GaugeBase)
      Me._WaitGauge = value
      ' Assigning Nothing skips beginWait; only a real gauge is told it is now waiting.
      If (Me._WaitGauge IsNot Nothing) Then
        Me._WaitGauge.beginWait()
      End If
    End Set
  End Property

  Public Overridable Sub raiseMessageEvent(ByVal pMessage As String)
    If eMessageEvent IsNot Nothing Then
      RaiseEvent eMessage(Me, New MessageEventArgs(pMessage))
    End If
  End Sub
  ''' <summary>
  ''' 检查发送命令数据是否为空，如果仍有上一个命令未及时处理，清空返回True否则返回False
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Function checkSentCommandIsNothing() As Boolean
    ' Returns True when no command is outstanding or the outstanding one was given up. Returns
    ' False while a reply may still arrive, after a resend, or when the lock is busy. The wait
    ' window is the larger of 500 ms and mDelayMSecond: 200 gives 500 ms, and 2000 gives 2000 ms.
    If Me._lockSentCommandData.WaitOne(100, False) Then
      Try
        If Me._SentCommandData IsNot Nothing Then
          Dim pTotalTimeSpan As TimeSpan = Date.Now.Subtract(Me._SentCommandData.mIOTime)
          If pTotalTimeSpan.TotalMilliseconds < Math.Max(CLng(500), Me.mRalteRiaConfig.mDelayMSecond) Then
            Return False  '如果小于延时那么返回表示繁忙，继续等待仪表的回应。
          Else
            ' clearSentCommand returns False when it resent the packet, which keeps the caller
            ' waiting for the new attempt.
            If Me.clearSentCommand() Then
              '送到geoway判断是否该断开设备，能重发的一定在sendatacommand
            Else  '如果移除命令失败则继续等待
              Return False
            End If
          End If
        End If
      Finally
        Me._lockSentCommandData.ReleaseMutex()
      End Try
      Return True
    Else
      Return False
    End If

  End Function


  Public Event eMessageNotReceived As InstrumentMessageNotReceiveEventHandler
  Public Event eMessageReceived As InstrumentMessageReceivedEventHandler

  Protected _SentCommandData As PacketProtocolBase
  Protected _lockSentCommandData As New Threading.Mutex
  Protected _LastTime As DateTime
  ''' <summary>
  ''' 清除已发送命令数据
  ''' </summary>
  ''' <remarks>当已发送命令数据不为空时，针对不同的情况，采用不同的办法处理
  ''' 如果尚在有效时间内，则继续等待；如果已超过时限，且所发命令重发次数已满，也要处理。
  ''' </remarks>
  Protected Function clearSentCommand() As Boolean
    ' Callers may already hold this Mutex; a Mutex is reentrant for its owning thread, so the
    ' nested WaitOne succeeds and each ReleaseMutex balances one acquisition.
    If Me._lockSentCommandData.WaitOne(100, False) Then
      Try
        If Me._SentCommandData IsNot Nothing Then
          Me._SentCommandData.mTryCounter += 1
          If Me._SentCommandData.mTryCounter >= Me._tryCountMax Then  '确保30秒仪表没反应则取消命令
            ' Giving up notifies listeners (which also frees the waiting gauge), reports a receive
            ' failure and empties the slot so the next command can be sent.
            Me.raiseCommandNotReceivedEvent(New ProtocolErrorDataEventArgs(Me._SentCommandData,
                                              "命令" & Me._SentCommandData.mBufferString & "已超时"))

            MyHub.mEvent.raiseCommIOEvent(EMCommMessageClass.receiveFail, Me._SentCommandData, "")
            Me._SentCommandData = Nothing
          Else
            ' The same packet object is resent, so its try counter carries across attempts.
            Me.sendCommandBase(Me._SentCommandData)
            Return False
          End If
        End If
      Finally
        Me._lockSentCommandData.ReleaseMutex()
      End Try

      Return True
    Else
      Return False
    End If
  End Function

  Protected Sub raiseCommandNotReceivedEvent(ByVal pEventArgs As ProtocolErrorDataEventArgs)
    ' The waiting gauge is released before handlers run, so they see no gauge waiting.
    Me.clearWaitGauge()
    RaiseEvent eMessageNotReceived(Me, pEventArgs)
  End Sub

  Protected Sub raiseCommandReceivedEvent(ByVal pPacket As PacketJSWResponse)
    If eMessageReceivedEvent IsNot Nothing Then
      RaiseEvent eMessageReceived(Me, New ProtocolDataEventArgs(pPacket, Me.mRalteRiaConfig))
    End If

  End Sub
  Public MustOverride Sub getInputMessage(ByVal pMessage() As Byte)
  Public MustOverride Sub heartBeat()
  Public MustOverride ReadOnly Property mIsRun As Boolean
  Public mProtocolType As EMProtocolType
  Protected MustOverride Function sendCommandBase(ByVal pSendData As PacketProtocolBase) As Lorvinix.ShareModule.HandleResult

  Protected MustOverride Sub createIOAdapter()
  Public Overridable Property mIOAdapter As Lorvinix.ProtocolParse.IOAdapterBase

  '在气象仪打开以后可以会重置的仪表，所以只好参照发送。
  Public mGaugeList As New Dictionary(Of Integer, GaugeBase)
  ''' <summary>
  ''' Gauges are keyed by their address; a second gauge with an address already present is ignored
  ''' and the first stays registered.
  ''' </summary>
  Public Sub addGauge(ByVal pGauge As GaugeBase)
    If Me.mGaugeList.ContainsKey(pGauge.mData.fGaugeAddress) = False Then
      pGauge.mContextProtocol = Me
      Me.mGaugeList.Add(pGauge.mData.fGaugeAddress, pGauge)
    End If
  End Sub
  Private _heartBeatErrorCount As Integer
  Protected _heartBeatBusy As Boolean = False
  Protected _pause As Boolean = False
  Private _lastBeatTime As DateTime = Date.Now

  Public Overridable Function run() As Lorvinix.ShareModule.HandleResult Implements Lorvinix.ShareModule.ILifecycle.ISoldier.run
    ' System.Timers.Timer raises Elapsed on thread-pool threads, so ticks can overlap;
    ' _heartBeatBusy makes an overlapping tick skip the heartbeat.
    Me.xCycleTimerCtrl = New Timers.Timer(50)
    AddHandler Me.xCycleTimerCtrl.Elapsed, AddressOf Me.xCycleTimerCtrl_Elapsed
    Me.xCycleTimerCtrl.Enabled = True
    Return Lorvinix.ShareModule.HandleResult.mOKResult
  End Function
  Protected Sub xCycleTimerCtrl_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    If Me._Halt Then
      Me.closeTimer()
      Return
    End If

    If Me._pause = False Then
      ' The count is reset after every heartbeat run, so it grows only across ticks skipped while
      ' busy. More than 1000 in a row, about 50 s at 50 ms, stops the timer.
      Me._heartBeatErrorCount += 1
      If Me._heartBeatBusy = False Then
        Try
          Me._heartBeatBusy = True
          Me.heartBeatBegin()
        Catch ex As Exception
          ' A failing heartbeat is only shown to the user; ticking continues.
          MsgBox(ex.Message)
        Finally
          Me._heartBeatErrorCount = 0
          Me._heartBeatBusy = False
        End Try
      End If

      If Me._heartBeatErrorCount > 1000 Then
        Me.closeTimer()
        MsgBox("串口" & Me.mPortName & "因系统或硬件故障，已停止工作，要恢复请排除故障以后重启软件或电脑。")
      End If

    End If
  End Sub
  Public Sub heartBeatBegin()
    ' If the mutex is not free within 20 ms, this tick does nothing.
    If Me._MutexPatrol.WaitOne(20, False) Then
      If Me._Halt = False Then
        Try
          If checkSentCommandIsNothing() = False Then
            Return
          End If
          Dim pSinceLastBeat As TimeSpan = Date.Now.Subtract(_lastBeatTime)
          ' Ticks arrive every 50 ms, but heartBeat runs once cycleInterval has passed; with 1000
          ' ms that is about one tick in twenty. The time is stamped before heartBeat, so a
          ' throwing beat still waits a full interval.
          If pSinceLastBeat.TotalMilliseconds < cycleInterval Then Return
          _lastBeatTime = Date.Now
          heartBeat()
        Finally
          Me._MutexPatrol.ReleaseMutex()
        End Try
      Else
        ' Halted after the tick looked: the mutex is handed straight back.
        Me._MutexPatrol.ReleaseMutex()
      End If
    End If
  End Sub

  Protected Sub closeTimer()
    If Me.xCycleTimerCtrl IsNot Nothing Then
      ' A tick already in progress can still finish after this.
      RemoveHandler xCycleTimerCtrl.Elapsed, AddressOf Me.xCycleTimerCtrl_Elapsed
      xCycleTimerCtrl.Enabled = False
      xCycleTimerCtrl = Nothing   '防止自动产生新的进程

    End If
  End Sub
  Public ReadOnly Property cycleInterval As Integer
    Get
      Return My.Settings.TimerCommandInterval
    End Get
  End Property
  Public Function sendWaitCommand(ByVal pRequestObject As IProtocolRequest) As Boolean
    ' Returns False when a beat or another send holds the mutex for more than 100 ms.
    If Me._MutexPatrol.WaitOne(100, False) Then
      Try
        Return Me.patrolWaitCommand(pRequestObject)
      Finally
        Me._MutexPatrol.ReleaseMutex()
      End Try
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Returns True when the request was sent, when sending must wait for an outstanding command, or
  ''' when halted. Returns False when nothing is queued or the writer lock times out. If the
  ''' sent-command lock isn't obtained within 100 ms, the function ends without a Return, which in
  ''' Visual Basic yields False.
  ''' </summary>
  Protected Function patrolWaitCommand(ByVal pObject As IProtocolRequest) As Boolean
    If Me._Halt Then Return True  '中止命令了。
    If Me._lockSentCommandData.WaitOne(100, False) Then
      Try
        If Me.checkSentCommandIsNothing() = False Then
          Return True  '前面还有正在等待仪表返回的命令，所以等待一而次
        End If
      Finally
        Me._lockSentCommandData.ReleaseMutex()
      End Try

      Try
        ' ReaderWriterLock throws ApplicationException on timeout, which the Catch below turns
        ' into False.
        pObject.mRWLockWaitCommand.AcquireWriterLock(100)

        Try
          If pObject.mWaitCommandQueue IsNot Nothing Then
            Dim pPendingCommand As PacketJSWRequest = pObject.mWaitCommandQueue
            If TypeOf pObject Is GaugeBase Then
              ' Setting mWaitGauge calls beginWait on the gauge before its command is sent.
              Me.mWaitGauge = pObject
            End If

            ' The result is ignored and the queue is left in place; for a gauge it is emptied
            ' later by clearWaitGauge.
            sendCommandBase(pPendingCommand)


            Return True
          Else
            Return False
          End If
        Finally
          pObject.mRWLockWaitCommand.ReleaseWriterLock()

        End Try
      Catch ex As ApplicationException

        MsgBox(ex.Message)

        Return False
      End Try
    End If
  End Function
  Public ReadOnly Property mIsUseBackupComm As Boolean
    Get
      If Me.mIOAdapter IsNot Nothing Then
        Return Me.mIOAdapter.mIsBackup
      Else
        Return False
      End If
    End Get
  End Property
  Public ReadOnly Property mPortName As String
    Get
      ' Without an adapter the configured name is used, so messages still name the port.
      If Me.mIOAdapter IsNot Nothing Then
        Return mIOAdapter.portName
      Else
        Return mRalteRiaConfig.mName
      End If
    End Get
  End Property
  Protected Sub closeIOAdapter()
    If Me.mIOAdapter IsNot Nothing Then
      ' The adapter is disposed and dropped; restartIOAdapter relies on this before creating a new
      ' one.
      Me.mIOAdapter.Dispose()
      Me.mIOAdapter = Nothing
    End If
  End Sub

#Region "以下成员实现IDisposable接口，用于回收使用过的资源。"
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Disposal order: stop the timer so no new ticks start, close the adapter, drop the
    ' outstanding command (skipped if its lock stays busy for 100 ms), and detach every event
    ' handler.
    If Me.disposedValue = False Then
      If disposing Then
        ' 不要添加你自己的代码，清除托管资源它们。
        closeTimer()
        closeIOAdapter()
        Me._GaugeEnumerator = Nothing
        If Me._lockSentCommandData.WaitOne(100, False) Then
          Try
            Me._SentCommandData = Nothing
          Finally
            Me._lockSentCommandData.ReleaseMutex()
          End Try
        End If

        If Me.eSendDataEvent IsNot Nothing Then
          Array.ForEach(Me.eSendDataEvent.GetInvocationList, Sub(p As [Delegate])
                                                               RemoveHandler eSendData, CType(p, EventHandler(Of SendEventArgs))

                                                             End Sub)
        End If

        If Me.eMessageNotReceivedEvent IsNot Nothing Then
          Array.ForEach(Me.eMessageNotReceivedEvent.GetInvocationList, Sub(p As [Delegate])
                                                                         RemoveHandler eMessageNotReceived, CType(p, InstrumentMessageNotReceiveEventHandler)

                                                                       End Sub)
        End If

        If Me.eMessageReceivedEvent IsNot Nothing Then
          Array.ForEach(Me.eMessageReceivedEvent.GetInvocationList, Sub(p As [Delegate])
                                                                      RemoveHandler eMessageReceived, CType(p, InstrumentMessageReceivedEventHandler)

                                                                    End Sub)
        End If
        ' The empty block waits up to 10 s for any holder of this object's command lock.
        ' ReaderWriterLock throws ApplicationException if that time runs out.
        Me.mRWLockWaitCommand.AcquireWriterLock(10000)
        Try

        Finally
          Me.mRWLockWaitCommand.ReleaseWriterLock()

        End Try
        If Me.mGaugeList IsNot Nothing AndAlso Me.mGaugeList.Count > 0 Then
          Me.mGaugeList.Clear()
        End If
      End If
      ' 让自己的代码释放本地资源。
      Me.mGaugeList = Nothing
    End If
    Me.disposedValue = True
  End Sub
  Private disposedValue As Boolean = False        ' 检测多余的调用

  Public Sub Dispose() Implements IDisposable.Dispose

    ' Setting the field directly marks the instance halted before disposal starts, so a tick that
    ' fires meanwhile closes the timer. The adapter's halt is not called; it is disposed instead.
    Me._Halt = True
    ' Starting to release resorces
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#Region "实现mGID键属性"
  Private _mGID As Guid
  Public Property mGID As Guid Implements IProtocolRequest.mGID
    Get
      Return Me._mGID
    End Get
    Set(ByVal value As Guid)
      Me._mGID = value
    End Set
  End Property

#End Region
  Public Sub New(pGID As Guid)
    mGID = pGID
  End Sub
  Private _InitOK As Boolean = False
  ''' <summary>
  ''' Only clears the halt flag; run must follow to start ticking.
  ''' </summary>
  Public Overridable Function init() As Lorvinix.ShareModule.HandleResult Implements Lorvinix.ShareModule.ILifecycle.ISoldier.init
    _Halt = False
    Return Lorvinix.ShareModule.HandleResult.mOKResult
  End Function
  '中止发生时，禁止
  Protected _CIUCommandResult As String
  Protected _Halt As Boolean
  Protected Function isHexNumberChar(ByVal pChar As Char) As Boolean
    ' Upper-casing first lets 'a' through 'f' count as hex digits.
    pChar = Char.ToUpper(pChar)
    If pChar = "0"c OrElse pChar = "1"c OrElse pChar = "2"c OrElse pChar = "3"c OrElse pChar = "4"c OrElse pChar = "5"c OrElse
       pChar = "6"c OrElse pChar = "7"c OrElse pChar = "8"c OrElse pChar = "9"c OrElse pChar = "A"c OrElse pChar = "B"c OrElse
       pChar = "C"c OrElse pChar = "D"c OrElse pChar = "E"c OrElse pChar = "F"c Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Sign and decimal point count too, so parseNumerString keeps them inside a number.
  ''' </summary>
  Public Shared Function isDigitNumberChar(ByVal pChar As Char) As Boolean
    If pChar = "0"c OrElse pChar = "1"c OrElse pChar = "2"c OrElse pChar = "3"c OrElse pChar = "4"c OrElse pChar = "5"c OrElse
     pChar = "6"c OrElse pChar = "7"c OrElse pChar = "8"c OrElse pChar = "9"c OrElse pChar = "+"c OrElse pChar = "-"c OrElse
     pChar = "."c Then
      Return True
    Else
      Return False

    End If
  End Function
  Public Shared Function parseNumerString(ByVal pMessage As String) As Double
    Dim pResult As String = String.Empty
    Dim pHasNumberChar As Boolean = False
    ' Only the first run of number characters is kept. "T=+12.5C" gives "+12.5", then 12.5. "1-2"
    ' gives "1-2", and Val stops at the inner sign, giving 1. A text with no digits gives an empty
    ' string, which Val turns into 0.
    For Each pChar As Char In pMessage
      If isDigitNumberChar(pChar) Then
        pResult &= pChar.ToString
        pHasNumberChar = True
      Else
        If pHasNumberChar Then  '如果出现数字断档则停止解析数字
          Exit For
        End If
      End If
    Next
    Return Val(pResult)
  End Function
  Public ReadOnly Property mInitOK As Boolean
    Get
      Return _InitOK
    End Get
  End Property

  Public ReadOnly Property mAddress As Integer Implements IProtocolRequest.mAddress
    Get
      Return Me.mCIUAddress
    End Get
  End Property


  Public Property mHalt As Boolean Implements Lorvinix.ShareModule.ILifecycle.ISoldier.mHalt
    Get
      Return _Halt
    End Get
    Set(value As Boolean)
      _Halt = value
      ' Halting stops the timer and tells the adapter to halt. Setting False does not restart
      ' anything; init and run do that.
      If _Halt Then
        closeTimer()
        If Me.mIOAdapter IsNot Nothing Then
          mIOAdapter.halt()
        End If
      End If
    End Set
  End Property

  Protected Overridable Function restartIOAdapter() As Lorvinix.ShareModule.HandleResult
    Do
      ' While paused, ticks skip the heartbeat, so nothing sends through the adapter being
      ' replaced.
      Me._pause = True
      Me._restartCounter += 1
      Try
        Me.closeIOAdapter()
        Me.createIOAdapter()
        Me.mIOAdapter.run()
        Me._pause = False
      Catch ex As Exception
        ' Each failure waits a second and tries again. On the 31st failure the error is shown, the
        ' counter is reset, and the loop ends with _pause still True. The next attempt then starts
        ' from zero, and ticks stay paused until then.
        If _restartCounter > 30 Then
          MsgBox(ex.Message)
          _restartCounter = 0
          Exit Do
        Else

          Threading.Thread.Sleep(1000)
          Continue Do
        End If
      End Try
      Exit Do
    Loop While _restartCounter <= 60

    _restartCounter = 0
    ' Ticks stay paused only when the adapter could not be restarted.
    Return If(Me._pause, Lorvinix.ShareModule.HandleResult.mFailResult, Lorvinix.ShareModule.HandleResult.mOKResult)
  End Function
  Protected _restartCounter As Integer = 0
  ''' <summary>
  ''' RaiseEvent does nothing when no handler is attached, so no check is needed here.
  ''' </summary>
  Protected Sub raiseSendDataEvents(ByVal pPacket As PacketProtocolBase)

    RaiseEvent eSendData(Me, New SendEventArgs(pPacket))
  End Sub
End Class
