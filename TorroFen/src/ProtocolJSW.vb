' Drives the JSW protocol over a serial adapter. Each heartbeat sends one read request whose
' arguments list the configured data items. Bytes from the adapter become STX-to-ETX frames, then
' replies, then stored values. Only one request is pending at a time, held in _SentCommandData
' under the _lockSentCommandData mutex: sendCommandBase sets it, and handleReceivedMessage clears
' it when a reply with the same key arrives. Items are read under mRWLock's read lock and written
' under its write lock, in the same order.
Imports System.Threading
Imports Lorvinix.DBProxy
Imports Lorvinix.ProtocolParse
Imports Lorvinix.ShareModule
Imports BelreMex

''' <summary>
''' 协议：晶石微协议处理模块
''' </summary>
''' <remarks></remarks>
Public Class ProtocolJSW
    Inherits ProtocolBase

#Region "协议格式和解析相关常量"
    '应答关键字
    Public Const STX As Integer = 2
    ''' <summary>
    ''' STX (2) and ETX (3) are the ASCII start- and end-of-text codes that frame messages, and CR
    ''' (13) follows ETX in a request.
    ''' </summary>
    Public Const ETX As Integer = 3
    Public Const ACK As Integer = 6 'ACK<FC>
    Public Const TOI_B As Integer = 66

    Public Const CR As Integer = 13

    ''' <summary>
    ''' Each TOR_ constant is the ASCII code of the letter in its name, for example TOR_A = 65 =
    ''' "A".
    ''' </summary>
    Public Const TOR_A As Integer = 65
    Public Const TOR_B As Integer = 66
    Public Const TOR_C As Integer = 67
    Public Const TOR_D As Integer = 68
    Public Const TOR_E As Integer = 69
    Public Const TOR_F As Integer = 70
    Public Const TOR_L As Integer = 76
    Public Const TOR_M As Integer = 77
    Public Const TOR_N As Integer = 78
    Public Const TOR_O As Integer = 79
    Public Const TOR_Q As Integer = 81
    Public Const TOR_S As Integer = 83
    Public Const TOR_T As Integer = 84
    Public Const TOR_U As Integer = 85
    Public Const TOR_W As Integer = 87
    Public Const TOR_X As Integer = 88
    Public Const TOR_Z As Integer = 90
#End Region

#Region "属性"

    ''' <summary>
    ''' Nothing until run has created the gauge enumerator, and while its current item is Nothing.
    ''' </summary>
    Public ReadOnly Property mCurrentGauge As GaugeBase
        Get
            If (_GaugeEnumerator Is Nothing) OrElse (_GaugeEnumerator.Current Is Nothing) Then
                Return Nothing
            Else
                Return CType(_GaugeEnumerator.Current, GaugeBase)
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when the adapter reports a connection and a call to getInputMessage has set
    ''' mCIUFound.
    ''' </summary>
    Public Overrides ReadOnly Property mIsRun As Boolean
        Get
            Return (Not mIOAdapter.disConnected) And mCIUFound
        End Get
    End Property
    Private _BCCCheckErrorCount As Integer = 0

    ''' <summary>
    ''' Argument string that run builds from the configuration when it is empty, then reuses for
    ''' every heartbeat request.
    ''' </summary>
    Private _commandArgs As String

#End Region


#Region "创建通讯适配器IOAdapter"

    Private _CommunicationAdapter As IOAdapterBase
    Public Overrides Property mIOAdapter As IOAdapterBase
        Set(value As IOAdapterBase)
            _CommunicationAdapter = value
        End Set
        Get
            Return _CommunicationAdapter
        End Get
    End Property


    ''' <summary>
    ''' Any existing adapter is disposed before it is replaced. The new one gets getInputMessage as
    ''' its handler for received bytes and is initialized but not started, so callers must call run
    ''' on it.
    ''' </summary>
    Protected Overrides Sub createIOAdapter()
        If Not mIOAdapter Is Nothing Then
            mIOAdapter.Dispose()
            mIOAdapter = Nothing
        End If
        mIOAdapter = New TankCommunicationAdapter(mRalteRiaConfig, AddressOf getInputMessage)
        mIOAdapter.init()
    End Sub

#End Region

#Region "工作流程"
    ''' <summary>
    ''' 开始本协议的工作
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function run() As HandleResult
        ' The gauge enumerator is created only on the first run and kept across later runs.
        If _GaugeEnumerator Is Nothing Then
            _GaugeEnumerator = mGaugeList.Values.GetEnumerator()
        End If

        mAutoPatrol = True
        _GaugeCount = mGaugeList.Count
        clearWaitGauge()
        clearSentCommand()
        _LastTime = DateTime.Now

        ' The parser is ready before the adapter can deliver bytes to getInputMessage.
        initProtocolParse()
        If (mIOAdapter Is Nothing) Then
            createIOAdapter()
            mIOAdapter.run()
        Else
            restartIOAdapter()
        End If

        ' If the configuration cannot be read, run returns that error here, after the adapter has
        ' already been started.
        If String.IsNullOrEmpty(_commandArgs) Then
            Dim aResult = createCommandByConfig()
            If aResult.mResult = EMHandleResult.handleOK Then
                _commandArgs = aResult.mValue
            Else
                Return HandleResult.createNotOKResult(aResult.mResult, aResult.mInfo)
            End If
        End If
        Return MyBase.run()
    End Function
#End Region

#Region "命令发送构建"

    ''' <summary>
    ''' Produces controlType,dataAddress pairs joined by commas, in mDataConfig order; for example,
    ''' items (66, 0) and (67, 1) give "66,0,67,1". If the read lock is not obtained within 1000 ms,
    ''' the general fail result is returned.
    ''' </summary>
    Public Function createCommandByConfig() As HandleInfoResult(Of String)
        '将数据配置逐个转化到命令中，格式：0x42,0,0,0;0x43,0,0,1;
        If mRalteRiaConfig Is Nothing Then
            Return HandleInfoResult(Of String).createNotOKResult(EMHandleResult.handleFail, "无效的数据配置")
        End If
        If (mRalteRiaConfig.mDataConfig Is Nothing) OrElse (mRalteRiaConfig.mDataConfig.Count <= 0) Then
            Return HandleInfoResult(Of String).createNotOKResult(EMHandleResult.handleFail, "数据配置字段为空")
        Else
            Dim aCommandBuilder As New Text.StringBuilder
            Dim aIsFirstItem As Boolean = True
            If mRalteRiaConfig.mRWLock.TryEnterReadLock(1000) Then
                Try
                    For Each aItem In mRalteRiaConfig.mDataConfig
                        If aIsFirstItem Then
                            aIsFirstItem = False
                        Else
                            aCommandBuilder.Append(",")
                        End If
                        aCommandBuilder.Append(aItem.controlType).Append(",").Append(aItem.dataAddress)
                    Next
                    Return HandleInfoResult(Of String).createOKResult(aCommandBuilder.ToString())
                Finally
                    mRalteRiaConfig.mRWLock.ExitReadLock()
                End Try
            Else
                Return HandleInfoResult(Of String).mFailResult
            End If
        End If
    End Function
#End Region

#Region " 发送指令组包"
    ''' <summary>
    ''' 根据配置信息，设置参数并发送读写命令
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub heartBeat()
        sendCommandByConfig()
    End Sub
    ''' <summary>
    ''' Each call builds a fresh "R" request from the cached arguments and raises the send event
    ''' whatever the send result was.
    ''' </summary>
    Private Function sendCommandByConfig() As HandleResult
        Dim aPacket As PacketJSWRequest = Nothing
        aPacket = New PacketJSWRequest(_commandArgs, mRalteRiaConfig)
        sendCommandBase(aPacket)
        MyHub.mEvent.raiseCommIOEvent(EMCommMessageClass.send, aPacket, "")
    End Function
#End Region

#Region "初始化和释放"

    Public Sub New(pConfig As ConfigRalteRia)
        MyBase.New(pConfig.mGID)
        mRalteRiaConfig = pConfig
    End Sub

    ''' <summary>
    ''' The parser and adapter are disposed only on explicit disposal, but both references are
    ''' cleared in every case.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not _protocolParse Is Nothing Then
                _protocolParse.Dispose()
            End If
            If Not mIOAdapter Is Nothing Then
                mIOAdapter.Dispose()
            End If
        End If
        _protocolParse = Nothing
        mIOAdapter = Nothing
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "串口发送数据"
    ''' <summary>
    ''' 发送串口命令
    ''' </summary>
    ''' <param name="pSendData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function sendCommandBase(pSendData As PacketProtocolBase) As HandleResult
        If MyHub.mHalt Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "系统已停止")
        End If
        If pSendData Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "发送命令包为空")
        End If
        ' pSendData must be a PacketJSWRequest, because it is converted to one here for packing.
        Dim aData As PacketJSWRequest = pSendData
        ' The mutex is held only while the pending request and its send time are recorded, so the
        ' receive path can take it during the write. A new request replaces any earlier one still
        ' waiting for its reply.
        If _lockSentCommandData.WaitOne(500, False) Then
            Try
                _SentCommandData = pSendData
                _SentCommandData.mIOTime = DateTime.Now
            Finally
                _lockSentCommandData.ReleaseMutex()
            End Try
            Try
                ' The packet is packed again before writing. Errors from packing or writing are
                ' logged and returned as a failure.
                Dim aPackIsOK = aData.pack()
                If aPackIsOK.mResult <> EMHandleResult.handleOK Then
                    Return aPackIsOK.getSelf()
                End If
                mIOAdapter.sendData(aData.mBuffer)
                raiseSendDataEvents(aData)
                Return HandleResult.mOKResult
            Catch ex As Exception
                MyHub.mLogHelper.writeError(ex, "")
                Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)
            End Try
        End If
    End Function
#End Region

#Region "重启串口"
    ''' <summary>
    ''' 重启串口
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function restartIOAdapter() As HandleResult
        '重启串口
        Do
            ' Each attempt pauses ticks and counts itself, and success clears _pause and leaves
            ' the loop. With the counter starting at 0, failures 1 to 30 each wait one second and
            ' retry; the 31st failure resets the counter, sets mHalt and gives up.
            _pause = True
            _restartCounter += 1
            Try
                closeIOAdapter()
                createIOAdapter()
                mIOAdapter.run()
                _pause = False
            Catch ex As Exception
                If _restartCounter > 30 Then
                    _restartCounter = 0
                    mHalt = True
                    Exit Do
                Else
                    Thread.Sleep(1000)
                End If
                Continue Do
            End Try
            Exit Do
        Loop While _restartCounter <= 60
        _restartCounter = 0
        ' Ticks stay paused only when the adapter could not be restarted.
        Return If(_pause, HandleResult.mFailResult, HandleResult.mOKResult)
    End Function
#End Region

#Region "协议解析"
    Private _protocolParse As ProtocolParse

    Private Sub initProtocolParse()
        If _protocolParse Is Nothing Then
            ' The parser is built once and reused across restarts; it splits input by content
            ' between the STX and ETX markers and does no checksum check.
            _protocolParse = New ProtocolParse(EMParseType.byContent, 4)
            '上升仪表协议是78 （2）开始 （3）结束
            _protocolParse.setMessageBegin(ProtocolJSW.STX)
            _protocolParse.setMessageEnd(ProtocolJSW.ETX)
            _protocolParse.setCheckType(EMCheckType.none, 0)
        End If
    End Sub

    ''' <summary>
    ''' 协议核心函数：将接收数据转化为回复数据包
    ''' </summary>
    ''' <param name="pMessage">物理层收到的原生数据</param>
    ''' <remarks></remarks>
    Public Overrides Sub getInputMessage(pMessage As Byte())

        If MyHub.mHalt Then
            Exit Sub
        End If

        ' Any call, even one with empty data, marks the device as found and refreshes _LastTime.
        mCIUFound = True
        _LastTime = DateTime.Now
        If pMessage Is Nothing OrElse pMessage.Length = 0 Then
            Exit Sub
        End If
        ' One chunk can yield several results or none; results that are not OK are skipped, and
        ' the rest are handled in order.
        Dim aReceiveList = _protocolParse.handleMessage(pMessage)
        If aReceiveList Is Nothing OrElse aReceiveList.Count <= 0 Then
            Exit Sub
        End If
        For Each aReceive In aReceiveList
            If aReceive.mResult <> EMHandleResult.handleOK Then Continue For
            handleReceivedMessage(aReceive.mValue)
        Next
    End Sub

    Private _messageLock As Object = New Object

    Private Sub handleReceivedMessage(pFrame As Byte())
        Dim aCommand As PacketJSWRequest = Nothing

        '标记收到命令
        Dim aResponse As PacketJSWResponse = New PacketJSWResponse(mRalteRiaConfig)

        ' The frame is dropped if the mutex is not obtained within 500 ms, if no request is
        ' pending, if the frame fails to parse (logged), or if its key differs. The Finally still
        ' releases the mutex on these Returns.
        If _lockSentCommandData.WaitOne(500, False) Then
            Try
                If _SentCommandData Is Nothing Then Return
                aCommand = _SentCommandData
                Dim aParseResult = aResponse.parse(pFrame)
                If aParseResult.mResult = EMHandleResult.handleFail Then
                    MyHub.mLogHelper.writerDebug("handleReceivedMessage.1:" & aParseResult.mValue, System.Diagnostics.TraceEventType.Warning)
                    Return
                End If
                If aCommand.compareAnswer(aResponse).mResult <> EMHandleResult.handleOK Then
                    Return
                End If
                aCommand.mResponse = aResponse
                aResponse.mRequest = aCommand
                ' Clearing the pending request means only the first matching reply is accepted; a
                ' second reply for the same request finds nothing pending.
                _SentCommandData = Nothing
            Finally
                _lockSentCommandData.ReleaseMutex()
            End Try
        End If

        ' Values are stored and events raised after the mutex is released; a failed store is
        ' logged, but the events are still raised.
        If Not aCommand Is Nothing Then
            '标记收到命令
            Dim aResult = receiveData(aResponse)
            If aResult.mResult <> EMHandleResult.handleOK Then
                MyHub.mLogHelper.writerDebug("handleReceivedMessage.2:" & aResult.mValue, System.Diagnostics.TraceEventType.Warning)
            End If
            raiseCommandReceivedEvent(aResponse)
            MyHub.mEvent.raiseCommIOEvent(EMCommMessageClass.receive, aResponse, "")
        End If
    End Sub

    ''' <summary>
    ''' Reply values go into mDataConfig by position, the i-th value to the i-th item, in the order
    ''' createCommandByConfig listed the items. On a lock timeout of 1000 ms, nothing is stored.
    ''' </summary>
    Public Function receiveData(pRalteRiaResponse As PacketJSWResponse) As HandleResult
        If mRalteRiaConfig Is Nothing Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "数据类不存在，无法处理接收数据")
        End If
        If mRalteRiaConfig.mRWLock.TryEnterWriteLock(1000) Then
            Try
                For i As Integer = 0 To pRalteRiaResponse.mValues.Count - 1
                    mRalteRiaConfig.mDataConfig.ElementAt(i).mValue = pRalteRiaResponse.mValues(i)
                Next
                Return HandleResult.mOKResult
            Finally
                mRalteRiaConfig.mRWLock.ExitWriteLock()
            End Try
        Else
            Return HandleResult.mFailResult
        End If
    End Function

#End Region

End Class
