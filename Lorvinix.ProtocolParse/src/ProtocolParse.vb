''' <summary>
''' Splits a stream of received bytes into frames. handleMessage appends each chunk to a shared
''' buffer under a lock, then repeatedly cuts complete frames off the buffer's front, returning one
''' HandleInfoResult per frame, match or failure. The parse type fixed at construction decides how a
''' frame is found: Modbus TCP frames by their MBAP length field, Modbus requests as 8 bytes ending
''' in a CRC, and Enraf and user-defined frames by begin and end markers or a fixed length, each
''' followed by optional check bytes. The setMessageBegin, setMessageEnd, addMessageError,
''' addMessageResult and setCheckType methods configure the markers, the whole-buffer patterns and
''' the check scheme, and handleMessage reads them on every pass. Bytes that do not yet form a
''' complete frame stay buffered until a later call completes them.
''' </summary>
Public Class ProtocolParse
    Implements IDisposable
    ''' <summary>
    ''' Control byte values; the enrafGPU constructor uses STX and ETX as its begin and end markers.
    ''' </summary>
    Public Const STX As Int32 = 2 'STX：Start of Text，（本文开始）缩写STX，数值2H，解释为本文开始。
    Public Const ETX As Int32 = 3 'ETX：End of Text，（本文结束）缩写ETX，数值03H，解释为本文结束。
    Public Const ACK As Int32 = 6 'ACK   ACKnowledge（确认）缩写ACK，数值06H，解释为响应主机选择此站，低级命令响应。
    Public Const CR As Int32 = 13 'CR    Carriage Return（回车）缩写CR，数值0DH，解释为前面资料将印在打字机上，机器执行回车动作。
    ''' <summary>
    ''' Set by each constructor; picks which branch of handleMessage splits the buffer into frames.
    ''' </summary>
    Protected _parseType As EMParseType


    ''' <summary>
    ''' Bytes received but not yet consumed. Frames are always cut from index 0, so leading bytes
    ''' that cannot start a frame are dropped first. handleMessage and the helpers it calls use it
    ''' while holding _lockObject.
    ''' </summary>
    Protected _ReceivedBuffer As New List(Of Byte)
    ''' <summary>
    ''' Serializes handleMessage, so chunks from concurrent callers are appended and parsed one at a
    ''' time.
    ''' </summary>
    Protected _lockObject As New Object


    '/// <summary>
    '/// 最小值，用于 userDefind 和 common
    '/// </summary>
    Public Property mMessageMinLength As Int32 = 8
    ''' <summary>
    ''' Consulted only when no begin marker is found. A buffer longer than this with no begin marker
    ''' is discarded, so unframed noise cannot grow without bound. The default is 32767.
    ''' </summary>
    Public Property mMessageMaxLength As Int32 = Int16.MaxValue

    ''' <summary>
    ''' When True, searchEnd ignores end markers and treats every frame as exactly mMessageMinLength
    ''' bytes plus check bytes. The marker constructors set it when the end marker is empty.
    ''' </summary>
    Public mFixedLength As Boolean = False '是否为固定帧长度

    ''' <summary>
    ''' Upper bound on total buffered bytes, checked right after each append in handleMessage; the
    ''' default is 32767.
    ''' </summary>
    Public mReceiveBufferSize As Int32 = Int16.MaxValue


    '/// <summary>
    '/// 数据开始标记，用于 userDefind 和 common
    '/// </summary>
    Private _mMessageBeginBytes As Byte()
    Protected Property mMessageBeginBytes As Byte()
        Get
            Return _mMessageBeginBytes
        End Get
        Set(value As Byte())
            _mMessageBeginBytes = value
        End Set
    End Property


    ''' <summary>
    ''' The value must fit in a byte, because it is converted when the one-element array is built.
    ''' </summary>
    Public Sub setMessageBegin(pBeginInt As Int32)
        Me.mMessageBeginBytes = New Byte() {pBeginInt}
    End Sub
    Public Sub setMessageBegin(pBeginByte As Byte)
        Me.mMessageBeginBytes = New Byte() {pBeginByte}
    End Sub
    ''' <summary>
    ''' Keeps the caller's array itself, so later changes to that array change the marker; the List
    ''' and String overloads build a new array.
    ''' </summary>
    Public Sub setMessageBegin(pBeginBytes As Byte())
        Me.mMessageBeginBytes = pBeginBytes
    End Sub
    Public Sub setMessageBegin(pBeginList As List(Of Byte))
        Me.mMessageBeginBytes = pBeginList.ToArray()
    End Sub
    ''' <summary>
    ''' Each character becomes one ASCII byte; characters outside ASCII are encoded as '?'.
    ''' </summary>
    Public Sub setMessageBegin(pBeginASCII As String)
        Me.mMessageBeginBytes = System.Text.Encoding.ASCII.GetBytes(pBeginASCII)
    End Sub


    '/// <summary>
    '/// 数据结束标记，用于 userDefind 和 common
    '/// </summary>
    Private _mMessageEndBytes As Byte()
    Protected Property mMessageEndBytes As Byte()
        Get
            Return _mMessageEndBytes
        End Get
        Set(value As Byte())
            _mMessageEndBytes = value
        End Set
    End Property


    ''' <summary>
    ''' Same conversions as setMessageBegin. An empty end marker makes searchEnd cut frames by
    ''' mMessageMinLength instead of searching for a marker.
    ''' </summary>
    Public Sub setMessageEnd(pEndInt As Int32)
        Me.mMessageEndBytes = New Byte() {pEndInt}
    End Sub
    Public Sub setMessageEnd(pEndByte As Byte)
        Me.mMessageEndBytes = New Byte() {pEndByte}
    End Sub
    Public Sub setMessageEnd(pEndBytes As Byte())
        Me.mMessageEndBytes = pEndBytes
    End Sub
    Public Sub setMessageEnd(pEndList As List(Of Byte))
        Me.mMessageEndBytes = pEndList.ToArray()
    End Sub
    Public Sub setMessageEnd(pEndASCII As String)
        Me.mMessageEndBytes = System.Text.Encoding.ASCII.GetBytes(pEndASCII)
    End Sub


    ''' <summary>
    ''' Patterns tested in insertion order against the start of the buffer on every loop pass. It
    ''' stays Nothing until the first addMessageError call.
    ''' </summary>
    Private _mErrorBytesList As List(Of Byte())
    Protected Property mErrorBytesList As List(Of Byte())
        Get
            Return _mErrorBytesList
        End Get
        Set(value As List(Of Byte()))
            _mErrorBytesList = value
        End Set
    End Property


    ''' <summary>
    ''' Each overload creates the list on first use and appends one pattern; duplicates are kept,
    ''' and the first match in list order wins.
    ''' </summary>
    Public Sub addMessageError(pErrorInt As Int32)
        If Me.mErrorBytesList Is Nothing Then Me.mErrorBytesList = New List(Of Byte())
        Me.mErrorBytesList.Add(New Byte() {pErrorInt})
    End Sub
    Public Sub addMessageError(pErrorByte As Byte)
        If Me.mErrorBytesList Is Nothing Then Me.mErrorBytesList = New List(Of Byte())
        Me.mErrorBytesList.Add(New Byte() {pErrorByte})
    End Sub
    Public Sub addMessageError(pErrorBytes As Byte())
        If Me.mErrorBytesList Is Nothing Then Me.mErrorBytesList = New List(Of Byte())
        Me.mErrorBytesList.Add(pErrorBytes)
    End Sub
    Public Sub addMessageError(pErrorList As List(Of Byte))
        If Me.mErrorBytesList Is Nothing Then Me.mErrorBytesList = New List(Of Byte())
        Me.mErrorBytesList.Add(pErrorList.ToArray())
    End Sub
    Public Sub addMessageError(pErrorASCII As String)
        If Me.mErrorBytesList Is Nothing Then Me.mErrorBytesList = New List(Of Byte())
        Me.mErrorBytesList.Add(System.Text.Encoding.ASCII.GetBytes(pErrorASCII))
    End Sub


    '只匹配开始
    Private _mResultBytesList As List(Of Byte())
    ''' <summary>
    ''' Result patterns are tested after the error patterns, so an error pattern wins when both
    ''' match the buffer start.
    ''' </summary>
    Protected Property mResultBytesList As List(Of Byte())
        Get
            Return _mResultBytesList
        End Get
        Set(value As List(Of Byte()))
            _mResultBytesList = value
        End Set
    End Property


    ''' <summary>
    ''' Result checking in handleMessage runs only once this list holds at least one pattern.
    ''' </summary>
    Public Sub addMessageResult(pResultInt As Int32)
        If Me.mResultBytesList Is Nothing Then Me.mResultBytesList = New List(Of Byte())
        Me.mResultBytesList.Add(New Byte() {pResultInt})
    End Sub
    Public Sub addMessageResult(pResultByte As Byte)
        If Me.mResultBytesList Is Nothing Then Me.mResultBytesList = New List(Of Byte())
        Me.mResultBytesList.Add(New Byte() {pResultByte})
    End Sub
    Public Sub addMessageResult(pResultBytes As Byte())
        If Me.mResultBytesList Is Nothing Then Me.mResultBytesList = New List(Of Byte())
        Me.mResultBytesList.Add(pResultBytes)
    End Sub
    Public Sub addMessageResult(pResultList As List(Of Byte))
        If Me.mResultBytesList Is Nothing Then Me.mResultBytesList = New List(Of Byte())
        Me.mResultBytesList.Add(pResultList.ToArray())
    End Sub
    Public Sub addMessageResult(pResultASCII As String)
        If Me.mResultBytesList Is Nothing Then Me.mResultBytesList = New List(Of Byte())
        Me.mResultBytesList.Add(System.Text.Encoding.ASCII.GetBytes(pResultASCII))
    End Sub


    ''' <summary>
    ''' Number of trailing check bytes counted into each marker-delimited or fixed-length frame;
    ''' setCheckType derives it from the check type.
    ''' </summary>
    Private _mCheckByteLength As Int32 = 0


    '/// <summary>
    '/// 检查码的字节长度，用于 enrafGPU
    '/// </summary>
    Protected Property mCheckByteLength As Int32
        Get
            Return _mCheckByteLength
        End Get
        Set(value As Int32)
            _mCheckByteLength = value
        End Set
    End Property


    '/// <summary>
    '/// 校验类型, enrafGPU 使用
    '/// </summary>
    Private _mCheckType As EMCheckType = EMCheckType.noneCheck
    Protected Property mCheckType As EMCheckType
        Get
            Return _mCheckType
        End Get
        Set(value As EMCheckType)
            _mCheckType = value
        End Set
    End Property


    ''' <summary>
    ''' The check length depends only on the type: 2 bytes for the CRC and sum checks, 1 for the
    ''' Enraf XOR, and 0 for every other type. userCheck frames therefore add no check bytes to the
    ''' frame length.
    ''' </summary>
    Public Sub setCheckType(pCheckType As EMCheckType, Optional pCheckByteLength As Int32 = 0)
        mCheckType = pCheckType
        Select Case mCheckType
            Case EMCheckType.crcCheck, EMCheckType.andCheck
                mCheckByteLength = 2
            Case EMCheckType.enrafCheck
                mCheckByteLength = 1
            Case Else '.noneCheck, EMCheckType.userCheck
                mCheckByteLength = 0
        End Select


    End Sub


    ''' <summary>
    ''' 开始处理数据包
    ''' </summary>
    ''' <param name="pMessage"></param>
    ''' <returns></returns>
    Public Function handleMessage(
                                   pMessage As Byte()
                                   ) As List(Of HandleInfoResult(Of Byte()))
        ' Results accumulate across loop passes, so one call can return several frames; an empty
        ' list means no frame is complete yet.
        Dim _result As New List(Of HandleInfoResult(Of Byte()))
        ' Null or empty input returns at once without touching the buffer.
        If pMessage Is Nothing OrElse pMessage.Length = 0 Then
            Return _result
        End If

        SyncLock _lockObject
            ' Dispose leaves the buffer as Nothing; recreating it here lets the parser keep
            ' working afterwards.
            If _ReceivedBuffer Is Nothing Then
                _ReceivedBuffer = New List(Of Byte)
            End If
            _ReceivedBuffer.AddRange(pMessage)

            ' The limit covers everything buffered, partial frames included. On overflow all
            ' of it is dropped and a single handleFail is returned.
            If _ReceivedBuffer.Count > mReceiveBufferSize Then
                _ReceivedBuffer.Clear()
                _result.Add(HandleInfoResult(Of Byte()).createNotOKResult(EMHandleResult.handleFail, "通讯接收缓冲溢出"))
                Return _result
            End If


            ' Positions are indexes into _ReceivedBuffer. The loop sets them again on each pass,
            ' because each pass removes bytes from the front.
            Dim _beginPos As Int32 = -1 '从0开始, -1表示没找到
            Dim _endPos As Int32 = -1 '从0开始, -1表示没找到

            ' Total bytes of the current frame: the end position plus the end marker length and
            ' the check byte count.
            Dim _receiveCount As Int32 = 0

            Do
                ' Too few bytes for any frame, so they are kept for the next call.
                If _ReceivedBuffer.Count < mMessageMinLength Then Exit Do

                'error check
                If searchError() >= 0 Then
                    If _ReceivedBuffer.Count < mMessageMinLength Then Exit Do

                    ' Error patterns are matched only at the start of the buffer. On a match
                    ' the whole buffer, not just one frame, is reported as handleFail with its
                    ' ASCII text in mInfo, and then cleared.
                    Dim _handleInfoResult = New HandleInfoResult(Of Byte())(EMHandleResult.handleFail)
                    _handleInfoResult.mInfo = System.Text.Encoding.ASCII.GetString(_ReceivedBuffer.ToArray())
                    _ReceivedBuffer.Clear()
                    _result.Add(_handleInfoResult)
                    Exit Do
                End If

                'result check
                If Not mResultBytesList Is Nothing AndAlso mResultBytesList.Count > 0 Then
                    Dim _handleResult = searchResult()
                    If _handleResult.mResult = EMHandleResult.handleOK Then
                        If _ReceivedBuffer.Count < mMessageMinLength Then Exit Do

                        ' A result pattern also matches only at the buffer start. The whole
                        ' buffer is cleared and reported as handleOK. mInfo holds it as ASCII,
                        ' and mValue holds the matched pattern, not the frame bytes.
                        Dim _infoResult = New HandleInfoResult(Of Byte())(EMHandleResult.handleOK)
                        _infoResult.mInfo = System.Text.Encoding.ASCII.GetString(_ReceivedBuffer.ToArray())
                        _infoResult.mValue = _handleResult.mValue
                        _ReceivedBuffer.Clear()
                        _result.Add(_infoResult)
                        Exit Do
                    End If
                End If

                ' With no begin marker, the frame is assumed to start at index 0.
                If mMessageBeginBytes.Count > 0 Then
                    _beginPos = searchBegin(0)
                Else
                    _beginPos = 0
                End If

                If _beginPos < 0 Then
                    ' No begin marker anywhere: the bytes are kept in case the marker arrives
                    ' later, unless they already exceed mMessageMaxLength, in which case they are
                    ' discarded.
                    If _ReceivedBuffer.Count > mMessageMaxLength Then
                        _ReceivedBuffer.Clear()
                    End If
                    Return _result '没有包头
                End If

                ' Bytes before the begin marker cannot be part of a frame. After this step every
                ' parser can read its frame from index 0.
                If _beginPos > 0 Then '丢掉包头之前的数据包
                    _ReceivedBuffer.RemoveRange(0, _beginPos)
                    _beginPos = 0
                End If

                ' Checked again, because dropping the leading bytes may have left too few.
                If _ReceivedBuffer.Count < mMessageMinLength Then Exit Do



                ' Bytes 4 and 5 form the MBAP length field, high byte first, and the default
                ' minimum of 8 for this type keeps index 5 in range. A nonzero high byte is taken
                ' as misalignment: one byte is dropped and the scan restarts one position later.
                If _parseType = EMParseType.modbusTcpRespose Then
                    If _ReceivedBuffer(4) <> 0 Then
                        _ReceivedBuffer.RemoveAt(0)
                        Continue Do
                    End If
                    Dim _handleResult = parseModbusTcpResponse()
                    ' Any result other than handleOK ends the loop, so complete frames still
                    ' queued behind a failure wait for the next call.
                    _result.Add(_handleResult)
                    If _handleResult.mResult = EMHandleResult.handleOK Then
                        Continue Do
                    Else
                        Exit Do
                    End If
                ElseIf _parseType = EMParseType.modbusTcpRequest Then
                    ' Same resync as for responses, except that a request whose length low byte is
                    ' zero is also treated as misaligned.
                    If _ReceivedBuffer(4) <> 0 OrElse _ReceivedBuffer(5) = 0 Then
                        _ReceivedBuffer.RemoveAt(0)
                        Continue Do
                    End If

                    Dim _handleResult = parseModbusTcpRequest()
                    _result.Add(_handleResult)
                    If _handleResult.mResult = EMHandleResult.handleOK Then
                        Continue Do
                    Else
                        Exit Do
                    End If
                ElseIf _parseType = EMParseType.modbusRequest Then
                    ' Modbus RTU requests are taken as exactly 8 bytes with no marker search. A
                    ' CRC failure drops one byte and ends this call.
                    Dim _handleResult = parseModbusRequest()
                    _result.Add(_handleResult)
                    If _handleResult.mResult = EMHandleResult.handleOK Then
                        Continue Do
                    Else
                        Exit Do
                    End If
                End If

                ' The Enraf and common paths differ only in which parse function consumes the
                ' frame and in whether a short frame exits the loop or returns directly, which
                ' yields the same result list.
                If _parseType = EMParseType.enrafGPU Then
                    ' searchEnd returns the index where the end marker starts, or the fixed frame
                    ' length when no end marker is used. Both -1 and 0 mean wait for more data.
                    _endPos = searchEnd(0)
                    If _endPos <= 0 Then
                        Return _result '没有包尾
                    End If
                    ' With both markers set, a second begin marker before the end marker means the
                    ' first frame was cut short. Everything before the later begin marker is
                    ' dropped and the search restarts. Example: STX x STX a b ETX drops the first
                    ' two bytes.
                    If needCheckBeginAgain() Then
                        Dim _laterBeginPos = searchBegin(1, _endPos)

                        If _laterBeginPos > 0 Then
                            _ReceivedBuffer.RemoveRange(0, _laterBeginPos)
                            Continue Do
                        End If
                    End If

                    ' Example for enrafGPU: STX at 0, ETX at 10 and one check byte give 10 + 1 + 1
                    ' = 12, so the frame is complete only once 12 bytes are buffered.
                    _receiveCount = calcReceiveLength(_endPos)
                    If _receiveCount > _ReceivedBuffer.Count Then
                        ' The end marker has been seen but the check bytes have not all arrived
                        ' yet.
                        Exit Do
                    End If

                    Dim _handleResult = parseEnrafResponse(_receiveCount)
                    _result.Add(_handleResult)
                    If _handleResult.mResult = EMHandleResult.handleOK Then
                        Continue Do
                    Else
                        Exit Do
                    End If
                Else
                    ' For userDefind or common with no end marker, _endPos equals
                    ' mMessageMinLength. Frames are then consecutive fixed-size chunks, for
                    ' example every 12 bytes with the common defaults.
                    _endPos = searchEnd(0)
                    If _endPos <= 0 Then
                        Return _result '没有包尾
                    End If
                    If needCheckBeginAgain() Then
                        Dim _laterBeginPos = searchBegin(1, _endPos)

                        If _laterBeginPos > 0 Then
                            _ReceivedBuffer.RemoveRange(0, _laterBeginPos)
                            Continue Do
                        End If
                    End If

                    _receiveCount = calcReceiveLength(_endPos)
                    If _receiveCount > _ReceivedBuffer.Count Then
                        Return _result '校验码不够位数
                    End If

                    Dim _handleResult = parseCommon(_receiveCount)
                    _result.Add(_handleResult)
                    If _handleResult.mResult = EMHandleResult.handleOK Then
                        Continue Do
                    Else
                        Exit Do
                    End If
                End If
            Loop While _ReceivedBuffer.Count >= mMessageMinLength
        End SyncLock


        Return _result
    End Function

    ''' <summary>
    ''' Searching again for a later begin marker only applies when both markers bound the frame.
    ''' With either marker missing, the begin position or the fixed length alone decides.
    ''' </summary>
    Private Function needCheckBeginAgain() As Boolean
        If Not mMessageBeginBytes Is Nothing AndAlso mMessageBeginBytes.Count > 0 _
            AndAlso Not mMessageEndBytes Is Nothing AndAlso mMessageEndBytes.Count > 0 Then '需要再次查找BEGIN
            Return True
        Else
            Return False
        End If
    End Function

    '/// <summary>
    '/// 获取接收到的帧的总字节长度
    '/// </summary>
    '/// <returns></returns>
    Private Function calcReceiveLength(pEndPos As Int32) As Int32
        ' pEndPos is the index where the end marker starts, or the fixed length. Adding the marker
        ' and check lengths gives the count of bytes from index 0 through the last check byte.
        Dim _result As Int32 = pEndPos
        If Not mMessageEndBytes Is Nothing AndAlso mMessageEndBytes.Count > 0 Then
            _result = _result + mMessageEndBytes.Length
        End If
        If Not mCheckByteLength <= 0 Then
            _result = _result + mCheckByteLength
        End If

        Return _result
    End Function

    '/// <summary>
    '/// 注意，只带pOffset时，只查找第一个，不会查找后面的数据帧
    '/// </summary>
    '/// <param name="pOffset"></param>
    '/// <param name="pEnd">不包括pEnd所在的位置</param>
    '/// <returns></returns>
    Private Function searchBegin(
                                    pOffset As Int32,
                                    Optional pEnd As Int32 = -1
                                    ) As Integer
        ' An empty marker matches at the starting position.
        If mMessageBeginBytes.Count <= 0 Then Return pOffset

        ' Single-byte markers use List.IndexOf. The count pEnd - pOffset keeps pEnd itself out of
        ' the search, so pOffset 1 and pEnd 10 search indexes 1 to 9.
        If mMessageBeginBytes.Count = 1 Then
            If pEnd > 0 Then
                Return _ReceivedBuffer.IndexOf(mMessageBeginBytes(0), pOffset, pEnd - pOffset)
            Else
                Return _ReceivedBuffer.IndexOf(mMessageBeginBytes(0), pOffset)
            End If
        End If


        ' For longer markers, the value passed on is a bound on start positions, capped so that
        ' the marker cannot run past the end of the buffer.
        Dim _searchRange As Int32
        If pEnd <= 0 Then
            _searchRange = _ReceivedBuffer.Count - mMessageBeginBytes.Count
        Else
            _searchRange = Math.Min(pEnd, _ReceivedBuffer.Count - mMessageBeginBytes.Count)
        End If

        Return searchIndex(pOffset, _searchRange, mMessageBeginBytes)
    End Function

    Private Function searchIndex(
                                    pOffset As Int32,
                                    pCount As Int32,
                                    pMessageBytes As Byte()
                                    ) As Int32

        ' In this shortcut pCount is an element count for IndexOf, while the loop below treats it
        ' as an exclusive bound on the start index. The two agree when pOffset is 0.
        If pMessageBytes.Count = 1 Then
            Return _ReceivedBuffer.IndexOf(pMessageBytes(0), pOffset, pCount)
        End If

        ' Naive match: at each start i, the pattern is compared byte by byte, abandoning on the
        ' first mismatch and returning i once the last byte matches.
        For i = pOffset To pCount - 1
            For j = 0 To pMessageBytes.Count - 1
                If _ReceivedBuffer(i + j) <> pMessageBytes(j) Then
                    Exit For
                ElseIf j = pMessageBytes.Count - 1 Then
                    Return i
                End If
            Next
        Next

        Return -1
    End Function

    '/// <summary>
    '/// 从pOffset个字节开始搜索，返回对应位置后标识位的位置, -1表示没找到
    '/// </summary>
    '/// <param name="pOffset"></param>
    '/// <returns></returns>
    Private Function searchEnd(
                                Optional ByVal pOffset As Int32 = 0
                                ) As Int32
        ' Fixed-length mode: the frame ends mMessageMinLength bytes after pOffset, and that whole
        ' span must already be buffered. Example: with a minimum of 8, 7 buffered bytes give -1
        ' and 8 give 8.
        If mFixedLength = True Then
            Dim _result = pOffset + mMessageMinLength
            If _result <= _ReceivedBuffer.Count Then '含列结尾
                Return _result
            Else
                Return -1
            End If
        Else
            If mMessageEndBytes Is Nothing OrElse mMessageEndBytes.Length <= 0 Then
                Dim _result = pOffset + mMessageMinLength
                If _result <= _ReceivedBuffer.Count Then '含列结尾
                    Return _result
                Else
                    Return -1
                End If
            End If
        End If

        ' Passing Count minus the marker length plus 1 lets the last possible start position be
        ' tested, so a marker at the very end of the buffer is found.
        Return searchIndex(pOffset, _ReceivedBuffer.Count - mMessageEndBytes.Count + 1, mMessageEndBytes)
    End Function

    '/// <summary>
    '/// 判断是否是错误
    '/// </summary>
    '/// <param name="pOffset"></param>
    '/// <returns></returns>
    Private Function searchError(
                                    Optional ByVal pOffset As Int32 = 0
                                    ) As Int32
        ' Returns the offset of the first pattern in list order that matches at pOffset, or -1
        ' when none matches.
        If Not mErrorBytesList Is Nothing AndAlso mErrorBytesList.Count > 0 Then
            Dim _index As Int32
            For Each _errorBytes As Byte() In mErrorBytesList
                _index = searchErrorSecond(_errorBytes, pOffset)

                If _index >= 0 Then
                    Return _index
                End If
            Next
        End If

        Return -1
    End Function

    '/// <summary>
    '/// 判断是否是错误第二步
    '/// </summary>
    '/// <param name="pErrorBytes"></param>
    '/// <param name="pOffset"></param>
    '/// <returns></returns>
    Private Function searchErrorSecond(
                                       pErrorBytes As Byte(),
                                        Optional ByVal pOffset As Int32 = 0
                                        ) As Int32
        Dim i As Integer
        ' Compares only at pOffset, never further into the buffer; an empty pattern never matches.
        If pErrorBytes.Length > 0 Then
            For i = 0 To pErrorBytes.Count - 1
                If _ReceivedBuffer(pOffset + i) <> pErrorBytes(i) Then
                    Exit For
                ElseIf i = pErrorBytes.Count - 1 Then
                    Return pOffset
                End If
            Next
        End If

        Return -1
    End Function

    '/// <summary>
    '/// 判断是否存在结果
    '/// </summary>
    '/// <param name="pOffset"></param>
    '/// <returns></returns>
    Private Function searchResult(
                                  Optional ByVal pOffset As Int32 = 0
                                  ) As HandleResult(Of Byte())
        ' Same start-only matching as searchError, but returns the matched pattern so that
        ' handleMessage can report which one arrived. handleFail here only means that no pattern
        ' matched.
        If Not mResultBytesList Is Nothing AndAlso mResultBytesList.Count > 0 Then
            Dim _index As Int32
            For Each _resultBytes As Byte() In mResultBytesList
                _index = searchResultSecond(_resultBytes, pOffset)

                If _index >= 0 Then
                    Return New HandleResult(Of Byte())(EMHandleResult.handleOK, _resultBytes)
                End If
            Next
        End If

        Return New HandleResult(Of Byte())(EMHandleResult.handleFail)
    End Function

    '/// <summary>
    '/// 判断是否是结果第二步
    '/// </summary>
    '/// <param name="pResultBytes"></param>
    '/// <param name="pOffset"></param>
    '/// <returns></returns>
    Private Function searchResultSecond(
                                       pResultBytes As Byte(),
                                        Optional ByVal pOffset As Int32 = 0
                                        ) As Int32
        Dim i As Integer
        ' An empty pattern never matches, like in searchErrorSecond.
        If pResultBytes.Length > 0 Then
            For i = 0 To pResultBytes.Count - 1
                If _ReceivedBuffer(pOffset + i) <> pResultBytes(i) Then
                    Exit For
                ElseIf i = pResultBytes.Count - 1 Then
                    Return pOffset
                End If
            Next
        End If

        Return -1
    End Function

    Private Function parseModbusTcpResponse() As HandleInfoResult(Of Byte())
        Dim _result As New HandleInfoResult(Of Byte())(EMHandleResult.handleContinue)

        ' The MBAP length field counts the bytes that follow it, so the whole frame is that count
        ' plus the 6 header bytes before it. handleMessage has already made sure byte 4 is zero.
        ' Example: byte 5 = 6 gives a 12-byte frame.
        Dim _len As Integer = _ReceivedBuffer(5) + 6

        ' Too few bytes: the result stays handleContinue and nothing is removed. The caller gets a
        ' handleContinue entry meaning "wait for more data".
        If _ReceivedBuffer.Count < _len Then
            Return _result
        Else
            ' The frame is copied out before removal, so mValue keeps its contents after the
            ' buffer changes.
            _result.mValue = _ReceivedBuffer.GetRange(0, _len).ToArray()
            _ReceivedBuffer.RemoveRange(0, _len)

            _result.mResult = EMHandleResult.handleOK
            Return _result
        End If
    End Function

    Private Function parseModbusTcpRequest() As HandleInfoResult(Of Byte())
        Dim _result As New HandleInfoResult(Of Byte())(EMHandleResult.handleContinue)

        ' Same length rule as parseModbusTcpResponse. A short buffer leaves a handleContinue entry
        ' and stops the loop in handleMessage.
        Dim _len As Integer = _ReceivedBuffer(5) + 6

        If _ReceivedBuffer.Count < _len Then
            Return _result
        Else
            _result.mValue = _ReceivedBuffer.GetRange(0, _len).ToArray()
            _ReceivedBuffer.RemoveRange(0, _len)

            _result.mResult = EMHandleResult.handleOK
            Return _result
        End If
    End Function

    Private Function parseModbusRequest() As HandleInfoResult(Of Byte())
        Dim _result As New HandleInfoResult(Of Byte())(EMHandleResult.handleContinue)

        ' Needs 8 buffered bytes, which the default minimum length of 8 for this parse type
        ' ensures.
        _result.mValue = _ReceivedBuffer.GetRange(0, 8).ToArray()

        ' The CRC covers the first 6 bytes and is compared with bytes 6 and 7 in the order
        ' getCRCCode returns them.
        Dim _crc = getCRCCode(_ReceivedBuffer.GetRange(0, 6).ToArray())
        Dim _receivedCrc(1) As Byte
        _receivedCrc(0) = _result.mValue(6)
        _receivedCrc(1) = _result.mValue(7)

        If BinaryHelper.Equals(_crc, _receivedCrc) Then
            _ReceivedBuffer.RemoveRange(0, 8)

            _result.mResult = EMHandleResult.handleOK
            Return _result
        Else
            _result.mResult = EMHandleResult.handleFail
            _result.mInfo = "CRC check error"
            ' Only one byte is dropped on a bad CRC, so the next pass or call retries framing one
            ' position later.
            _ReceivedBuffer.RemoveRange(0, 1)
            Return _result
        End If
    End Function


    '---------------
    Private Function parseEnrafResponse(pMessageLength As Int32) As HandleInfoResult(Of Byte())
        Dim _result As New HandleInfoResult(Of Byte())(EMHandleResult.handleContinue)

        ' The frame is removed before its check runs, so a frame that fails the check is still
        ' consumed; the caller gets handleFail with the check message in mInfo.
        Dim _tmpBytes As List(Of Byte) = _ReceivedBuffer.GetRange(0, pMessageLength)
        _ReceivedBuffer.RemoveRange(0, pMessageLength)

        If mCheckByteLength > 0 Then
            Dim _handleResult = verificationCheckCode(_tmpBytes)
            If _handleResult.mResult = EMHandleResult.handleFail Then
                _result.mResult = EMHandleResult.handleFail
                _result.mInfo = _handleResult.mValue
                Return _result
            End If
        End If

        _result.mValue = _tmpBytes.ToArray()
        _result.mResult = EMHandleResult.handleOK
        Return _result
    End Function

    ''' <summary>
    ''' Same steps as parseEnrafResponse: remove the frame, verify its check bytes, then return it
    ''' in mValue.
    ''' </summary>
    Private Function parseCommon(pMessageLength As Int32) As HandleInfoResult(Of Byte())
        Dim _result As New HandleInfoResult(Of Byte())(EMHandleResult.handleContinue)

        Dim _tmpBytes As List(Of Byte) = _ReceivedBuffer.GetRange(0, pMessageLength)
        _ReceivedBuffer.RemoveRange(0, pMessageLength)

        If mCheckByteLength > 0 Then
            Dim _handleResult = verificationCheckCode(_tmpBytes)
            If _handleResult.mResult = EMHandleResult.handleFail Then
                _result.mResult = EMHandleResult.handleFail
                _result.mInfo = _handleResult.mValue
                Return _result
            End If
        End If

        _result.mValue = _tmpBytes.ToArray()
        _result.mResult = EMHandleResult.handleOK
        Return _result
    End Function

    Private Function verificationCheckCode(pFrame As List(Of Byte)) As HandleResult(Of String)
        Dim _result As New HandleResult(Of String)(EMHandleResult.handleOK)
        If mCheckByteLength <= 0 Then
            _result.mResult = EMHandleResult.handleOK
            Return _result
        End If

        If pFrame.Count < mCheckByteLength Then
            _result.mResult = EMHandleResult.handleFail
            _result.mValue = "命令帧长度太短"
            Return _result
        End If


        ' The check bytes are the last mCheckByteLength bytes of the frame, and every byte before
        ' them, markers included, is covered. Example: in a 12-byte frame with 2 CRC bytes, bytes
        ' 0 to 9 are checked against bytes 10 and 11.
        Dim _data = pFrame.GetRange(0, pFrame.Count - mCheckByteLength)
        Dim _checkBytes = pFrame.GetRange(pFrame.Count - mCheckByteLength, mCheckByteLength)


        If mCheckType = EMCheckType.crcCheck Then
            'CRC检查出现错误
            Dim _crc = getCRCCode(_data.ToArray())
            ' CRC bytes are compared in BitConverter order, low byte first on little-endian
            ' machines, while the sum check below is compared high byte first.
            If BinaryHelper.isEqual(_checkBytes.ToArray(), _crc) = True Then
                _result.mResult = EMHandleResult.handleOK
            Else
                _result.mResult = EMHandleResult.handleFail
                _result.mValue = "CRC check error"
            End If

        ElseIf mCheckType = EMCheckType.andCheck Then
            'and检查出现错误
            Dim _andCode = getAndCode(_data.ToArray())
            If BinaryHelper.isEqual(_checkBytes.ToArray(), _andCode) = True Then
                _result.mResult = EMHandleResult.handleOK
            Else
                _result.mResult = EMHandleResult.handleFail
                _result.mValue = "And check error"
            End If
        ElseIf mCheckType = EMCheckType.enrafCheck Then
            'Enr@f
            Dim _enrafCode = getEnrafCCode(_data.ToArray())
            If BinaryHelper.isEqual(_checkBytes.ToArray(), _enrafCode) = True Then
                _result.mResult = EMHandleResult.handleOK
            Else
                _result.mResult = EMHandleResult.handleFail
                _result.mValue = "enraf check error"
            End If

        End If

        Return _result
    End Function


    ''' <summary>
    ''' userDefind and common start with no markers and a minimum of 12, so frames become fixed
    ''' 12-byte chunks. enrafGPU frames run from STX to ETX plus one XOR check byte. Other types
    ''' keep the default minimum of 8 and use their own parsers.
    ''' </summary>
    Public Sub New(pParseType As EMParseType)
        _parseType = pParseType
        Select Case _parseType
            Case EMParseType.userDefind, EMParseType.common
                mMessageBeginBytes = New Byte() {}
                mMessageEndBytes = New Byte() {}
                mMessageMinLength = 12

            Case EMParseType.enrafGPU
                Me.setCheckType(EMCheckType.enrafCheck)
                Me.setMessageBegin(STX)
                Me.setMessageEnd(ETX)
                mMessageMinLength = 8

            Case Else
                mMessageBeginBytes = New Byte() {}
                mMessageEndBytes = New Byte() {}

        End Select
    End Sub


    Public Sub New(
                    pParseType As EMParseType,
                    pMessageMinLength As Int32
                   )
        Me.New(pParseType)

        ' The minimum is overridden only for userDefind; other types keep the value set by the
        ' first constructor.
        If pParseType = EMParseType.userDefind Then
            mMessageMinLength = pMessageMinLength
        End If

    End Sub

    Public Sub New(
                    pMessageBeginBytes As Byte(),
                    pMessageEndBytes As Byte(),
                    pMessageMinLength As Int32,
                    pCheckType As EMCheckType
                   )
        ' Markers come from the caller. An empty end marker switches to fixed-length frames of
        ' pMessageMinLength bytes plus check bytes.
        _parseType = EMParseType.userDefind
        Me.setMessageBegin(pMessageBeginBytes)
        Me.setMessageEnd(pMessageEndBytes)
        mMessageMinLength = pMessageMinLength
        setCheckType(pCheckType)
        If mMessageEndBytes.Length <= 0 Then mFixedLength = True
    End Sub


    Public Sub New(
                   pMessageBeginBytes As Byte(),
                   pMessageEndBytes As Byte(),
                   pMessageMinLength As Int32
                  )
        ' Same as the previous constructor, but with no check bytes.
        _parseType = EMParseType.userDefind
        Me.setMessageBegin(pMessageBeginBytes)
        Me.setMessageEnd(pMessageEndBytes)
        mMessageMinLength = pMessageMinLength
        setCheckType(EMCheckType.noneCheck)
        If mMessageEndBytes.Length <= 0 Then mFixedLength = True
    End Sub


    ''' <summary>
    ''' Reflected CRC-16 with polynomial 0xA001 and initial value 0xFFFF, the CRC-16/MODBUS
    ''' algorithm; for the ASCII bytes of 123456789 it yields 0x4B37.
    ''' </summary>
    Public Shared Function getCRCCode(ByVal pData As Byte()) As Byte()
        Dim _result As UShort = &HFFFF
        For Each _bt In pData
            _result = _result Xor _bt
            For i = 0 To 8 - 1
                If (_result And &H1) <> 0 Then
                    _result = _result >> 1
                    _result = _result Xor &HA001
                Else
                    _result = _result >> 1
                End If
            Next
        Next
        ' BitConverter uses machine byte order, so on little-endian hardware the low byte comes
        ' first, as Modbus RTU sends it.
        Return BitConverter.GetBytes(_result)
    End Function

    ''' <summary>
    ''' XOR of the low 7 bits of every byte except the first, so the begin marker is skipped.
    ''' Example: {02, 41, 42, 03} gives 41 xor 42 xor 03 = 00.
    ''' </summary>
    Public Shared Function getEnrafCCode(ByVal pData As Byte()) As Byte()
        Dim _result As Byte = 0
        For i = 1 To pData.Length - 1
            _result = _result Xor Convert.ToByte(pData(i) And &H7F)
        Next
        Return {_result}
    End Function

    ''' <summary>
    ''' Sum of all bytes, returned high byte first because BitConverter's low-first order is
    ''' reversed. For {0x01, 0x02, 0xFF} the sum is 0x0102, returned as {0x01, 0x02}. A sum past
    ''' 0xFFFF keeps its low 16 bits.
    ''' </summary>
    Public Shared Function getAndCode(pBytes As Byte()) As Byte()
        Dim _result As UShort
        For Each _bt In pBytes
            ' Adding in Integer keeps the addition from overflowing UShort; the mask then brings
            ' the sum back into range before the conversion.
            _result = CUShort((CInt(_result) + _bt) And &HFFFF)
        Next

        Dim _resultBytes = BitConverter.GetBytes(_result)
        Array.Reverse(_resultBytes)
        Return _resultBytes
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The cleanup runs only on the first call; later calls find disposedValue already set.
        If Not Me.disposedValue Then
            If disposing Then
                If Not _ReceivedBuffer Is Nothing Then
                    _ReceivedBuffer.Clear()
                End If
            End If

            ' The buffer is released whether or not disposing is True. handleMessage recreates it
            ' if it is called afterwards.
            Me._ReceivedBuffer = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入以上 Dispose(disposing As Boolean)中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
