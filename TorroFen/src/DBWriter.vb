' Periodically writes a snapshot of every configured data table to the database and prunes old
' rows. run starts a one-second timer, and its handler lets one tick in at a time through an
' auto-reset event. A tick that gets the event calls write, which builds one insert per table and
' runs them together with any batches queued earlier. A tick that cannot get the event within 100
' ms only queues its batch in _CachedSQL. clear runs on the first tick and again after a long
' stretch of writing ticks, and init only reports whether the shared connection manager is ready.
Imports Lorvinix.ProtocolParse
Imports Lorvinix.DBProxy
Imports Lorvinix.ShareModule
Imports BelreMex

Public Class DBWriter
    Implements IDisposable

    Private _Timer As Timers.Timer
    Private _CachedSQL As List(Of String)
    ''' <summary>
    ''' Values 3 down to 0 are warm-up ticks that do not write, and 3 also triggers the first clear.
    ''' Negative values count writing ticks until the count drops below -36000, when clear runs and
    ''' the count restarts.
    ''' </summary>
    Private _BeginCounter As Integer = 3
    ''' <summary>
    ''' Failure budget shared by both write paths and never restored on success: 1001 failures take
    ''' it from 1000 to -1, and the next failure stops the timer.
    ''' </summary>
    Private _errorCounter As Integer = 1000
    ''' <summary>
    ''' Limits how many consecutive ticks that miss the event may queue a batch; it is reset to 100
    ''' whenever a tick gets the event.
    ''' </summary>
    Private _cacheCounter As Integer = 100
    ''' <summary>
    ''' Starts signaled so the first tick can enter; each successful wait resets it, so only one
    ''' tick body runs until Set is called.
    ''' </summary>
    Private _lock As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Set by run and by every write call; only its Second field is compared in the tick.
    ''' </summary>
    Private _lastTime As Date

    Public Function init() As HandleResult
        If Not (mConnectionManager.mOK) Then
            Return HandleResult.mFailResult
        End If
        Return HandleResult.mOKResult
    End Function

    Public Function run() As HandleResult
        _Timer = New System.Timers.Timer(1000)
        AddHandler _Timer.Elapsed, AddressOf timer_Elapsed
        _Timer.Start()
        _CachedSQL = New List(Of String)
        _lastTime = Date.Now
        Return HandleResult.mOKResult
    End Function

    Private _Target As Integer = 1

    Private Sub timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        If _lock.WaitOne(100) Then
            ' Skips a tick that lands in the same clock second as the last write, for example
            ' after a slow write. The event must be set before returning, or no later tick could
            ' enter.
            If Date.Now.Second = _lastTime.Second Then
                _lock.Set()
                Return
            End If
            If _BeginCounter >= 0 Then
                If _BeginCounter = 3 Then
                    clear()
                End If
            Else
                ' After reset to 0, the decrement below makes the counter -1, so the very next
                ' tick writes again.
                If _BeginCounter < -36000 Then
                    clear()
                    _BeginCounter = 0
                End If
                Dim lResult = write()
                If lResult.mResult <> EMHandleResult.handleOK Then
                    mLogHelper.writerDebug(lResult.mValue, TraceEventType.Warning)
                    If _errorCounter >= 0 Then
                        _errorCounter -= 1
                    Else
                        mLogHelper.writerDebug("写入异常次数超限，停止定时写入功能,请重启软件后恢复", TraceEventType.Warning)
                        _Timer.Stop()
                    End If
                End If
            End If
            _BeginCounter -= 1
            _cacheCounter = 100
            _lock.Set()
            Return
        End If
        ' Reached when the previous tick still holds the event after 100 ms. Such a tick only
        ' queues its batch, and after 100 of these in a row further snapshots are dropped until a
        ' tick gets the event again.
        If _cacheCounter > 0 Then
            Dim lResult As HandleResult = write(True)
            If lResult.mResult <> EMHandleResult.handleOK Then
                mLogHelper.writerDebug(lResult.mValue, TraceEventType.Warning)
                If _errorCounter >= 0 Then
                    _errorCounter -= 1
                Else
                    mLogHelper.writerDebug("写入异常次数超限，停止定时写入功能,请重启软件后恢复", TraceEventType.Warning)
                    _Timer.Stop()
                End If
            End If
        End If
        _cacheCounter -= 1
    End Sub

    Public Function write(Optional pOnlyCached As Boolean = False) As HandleResult
        If mHalt OrElse mSanJinConfigData Is Nothing Then
            Return HandleResult.mFailResult
        End If
        ' One agent per call collects every table's insert into a single SQL batch.
        Dim mSqlAgent = New SqlAgent(mConnectionManager.mainConnectionString)
        _lastTime = Date.Now
        For Each kv As KeyValuePair(Of String, ConfigRalteRia) In mSanJinConfigData
            Dim lConfig As ConfigRalteRia = kv.Value
            If lConfig.mDataConfig Is Nothing OrElse lConfig.mDataConfig.Count <= 0 OrElse [String].IsNullOrEmpty(lConfig.mTableName) Then
                Continue For
            End If
            mSqlAgent.clearParameter()
            ' A table whose lock is not obtained within one second is left out of this batch, so
            ' it does not block the tick.
            If lConfig.mRWLock.TryEnterReadLock(1000) Then
                Try

                    For Each dc As ConfigRalteRiaCommItem In lConfig.mDataConfig
                        ' Parameter names come from the data address, so items sharing an address
                        ' keep only the first one's value.
                        Dim lParamName As String = "f" & dc.dataAddress
                        If mSqlAgent.parameters.ContainsKey(lParamName) Then
                            Continue For
                        End If
                        mSqlAgent.addParameterNumber(lParamName, dc.mValue, lParamName)
                    Next
                    Dim mSQLStr As String = mSqlAgent.createInsert(lConfig.mTableName)
                    mSqlAgent.addSqlString(mSQLStr)
                Finally
                    lConfig.mRWLock.ExitReadLock()
                End Try
                Continue For

            End If
        Next
        Try
            ' Cached mode only stores the batch. The next executing write adds the stored batches
            ' after its own statements.
            ' Ticks run on pool threads, so the cache is only touched under its own lock.
            If pOnlyCached Then
                SyncLock _CachedSQL
                    _CachedSQL.Add(mSqlAgent.getSqlString())
                End SyncLock
            Else
                ' Queued batches are appended after this call's inserts, and the queue is emptied
                ' before the execution runs.
                If _CachedSQL IsNot Nothing AndAlso _CachedSQL.Count > 0 Then
                    SyncLock _CachedSQL
                        For Each sqlS As String In _CachedSQL
                            mSqlAgent.addSqlString(sqlS, True)
                        Next
                        _CachedSQL.Clear()
                    End SyncLock
                End If
                mSqlAgent.executeSqlString(True, True)
            End If

        Catch ex As Exception
            ' Any exception becomes a failure result carrying the message, which the tick logs and
            ' counts against the failure budget.
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "写入数据库出现异常：" & ex.Message)
        End Try
        Return HandleResult.mOKResult
    End Function

    Private Function clear() As HandleResult
        If mHalt OrElse mSanJinConfigData Is Nothing Then
            Return HandleResult.mFailResult
        End If
        Dim mSqlAgent = New SqlAgent(mConnectionManager.mainConnectionString)

        For Each kv As KeyValuePair(Of String, ConfigRalteRia) In mSanJinConfigData
            Dim lConfig As ConfigRalteRia = kv.Value
            If lConfig.mDataConfig Is Nothing OrElse lConfig.mDataConfig.Count <= 0 OrElse [String].IsNullOrEmpty(lConfig.mTableName) Then
                Continue For
            End If
            mSqlAgent.clearCondition()
            ' Deletes rows saved more than 85 hours ago; a clear at 12:00 removes rows saved
            ' before 23:00 four days earlier.
            mSqlAgent.addCondition2("fSaveTime", CompareType.mLowerThan, DateTime.Now.AddHours(-85), "时间条件")
            Dim mSQLStr As String = mSqlAgent.createDelete(lConfig.mTableName)
            mSqlAgent.addSqlString(mSQLStr)
        Next
        Try
            ' All deletes run in one execution. The tick ignores the returned result, so a failed
            ' prune waits for the next scheduled clear.
            mSqlAgent.executeSqlString(True, True)
        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "执行数据清理出现异常：" & ex.Message)
        End Try
        Return HandleResult.mOKResult
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Cleanup runs only once, and later calls find disposedValue already set and do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _CachedSQL IsNot Nothing AndAlso _CachedSQL.Count > 0 Then
                    _CachedSQL.Clear()
                End If
                If _Timer IsNot Nothing Then
                    _Timer.Dispose()
                End If
            End If

            _Timer = Nothing
            _CachedSQL = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
    End Sub

#End Region

End Class
