' Holds the process-wide shared state and runs the startup and shutdown sequence. init creates the
' ConnectionManager from the configured connection string, then the DBWriter, and stops at the
' first result that is not OK. run starts the DBWriter, so it needs a successful init first.
' disposeAll sets mHalt and disposes the Modbus export, every protocol and the connection manager.
' It then sets the shared references to Nothing.
Imports BelreMex
Imports Modbus.Data
Imports System.IO.Ports
Imports Lorvinix.ShareModule


''' <summary>
''' 应用全局唯一类
''' </summary>
''' <remarks></remarks>
Module MyHub

    Public mEvent As New MyEvent
    ''' <summary>
    ''' Set True by disposeAll; other code can poll it to learn that shutdown has begun.
    ''' </summary>
    Public mHalt As Boolean = False

    Public mUseTestValue As Boolean = False

    Public mLogHelper As New LogHelper
    Public mRalteRiaProtocolList As Dictionary(Of String, ProtocolJSW)
    Public mMainForm As FMShow
    Public mModbusExport As ModbusExport
    Public mModbusData As DataStore
    Public mSanJinConfigData As SortedList(Of String, ConfigRalteRia)
    Public mConnectionManager As ConnectionManager

    '数据库写入线程;
    Public mDBWriter As DBWriter

    Public Function init() As Lorvinix.ShareModule.HandleResult
        Try
            mConnectionManager = New ConnectionManager
            Dim lHR As Lorvinix.ShareModule.HandleResult

            lHR = mConnectionManager.init(My.Settings.myConnectionString1)
            If lHR.mResult <> EMHandleResult.handleOK Then
                ' Returns without creating a DBWriter, so a failed connection leaves mDBWriter as
                ' it was before the call.
                Return lHR.getSelf()
            End If

            mDBWriter = New DBWriter
            lHR = mDBWriter.init()
            If lHR.mResult <> EMHandleResult.handleOK Then
                Return lHR.getSelf()
            End If
        Catch ex As Exception
            ' Exceptions become a handleFail result, so init does not throw.
            Return Lorvinix.ShareModule.HandleResult.createNotOKResult(EMHandleResult.handleFail, "初始化错误：" & ex.Message)
        End Try

        Return HandleResult.mOKResult
    End Function

    ''' <summary>
    ''' Requires a successful init. Otherwise mDBWriter is Nothing, and the resulting exception is
    ''' returned as handleFail.
    ''' </summary>
    Public Function run() As Lorvinix.ShareModule.HandleResult

        Try
            Dim lHR As Lorvinix.ShareModule.HandleResult

            '数据库写入线路;

            lHR = mDBWriter.run()

            If lHR.mResult <> EMHandleResult.handleOK Then
                Return lHR.getSelf()
            End If

        Catch ex As Exception
            Return Lorvinix.ShareModule.HandleResult.createNotOKResult(EMHandleResult.handleFail, "运行启动错误：" & ex.Message)
        End Try

        Return Lorvinix.ShareModule.HandleResult.mOKResult

    End Function

    Public Sub disposeAll()
        mHalt = True
        If mModbusExport IsNot Nothing Then
            mModbusExport.Dispose()
        End If

        If Not mRalteRiaProtocolList Is Nothing AndAlso mRalteRiaProtocolList.Count > 0 Then
            ' Each protocol is disposed before the dictionary is cleared and then dropped.
            For Each p As KeyValuePair(Of String, ProtocolJSW) In mRalteRiaProtocolList
                p.Value.Dispose()
            Next
            mRalteRiaProtocolList.Clear()
        End If

        If Not mSanJinConfigData Is Nothing AndAlso mSanJinConfigData.Count > 0 Then
            mSanJinConfigData.Clear()
        End If

        If mConnectionManager IsNot Nothing Then mConnectionManager.Dispose()
        mConnectionManager = Nothing
        mModbusExport = Nothing
        mRalteRiaProtocolList = Nothing
        mModbusData = Nothing
        mSanJinConfigData = Nothing
        ' After this, mEvent and mLogHelper are Nothing, so any later raise or log call throws
        ' NullReferenceException; disposeAll must be the final step.
        mEvent = Nothing

        mLogHelper = Nothing
        mMainForm = Nothing
    End Sub
End Module
