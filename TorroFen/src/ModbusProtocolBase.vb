' Shared base for Modbus output channels. The constructor takes the owning ModbusExport and a
' server configuration and copies its GID. ModbusExport then sets the manager and configuration
' and calls init and run, which here only return OK for subclasses to extend. The base holds a
' receive buffer, a cycle timer and a network adapter, all released by Dispose, which subclasses
' call last from their own override. A shared helper turns a boxed primitive into bytes through
' ModbusBinaryConverter.
Imports System.Timers
Imports BelreMex
Imports Lorvinix.ProtocolParse
Imports Lorvinix.ShareModule

''' <summary>
''' modbus协议基类 
''' </summary>
''' <remarks></remarks>
Public MustInherit Class ModbusProtocolBase
    Implements ILifecycle.ISoldier

    Protected xCycleTimerCtrl As Timers.Timer

    ''' <summary>
    ''' Always False and not overridable, so no subclass can report thread mode through it.
    ''' </summary>
    Public ReadOnly Property mIsThreadMode As Boolean
        Get
            Return False
        End Get
    End Property


    Public mManager As ModbusExport

    Protected _ReceivedBuffer As New List(Of Byte)
    Protected _receivedBufferLock As New Object

    Public mCommConfig As ConfigModbusServer

    Public Overridable Sub setComConfig(pComConfig As ConfigModbusServer)
        mCommConfig = pComConfig
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not xCycleTimerCtrl Is Nothing Then
                    ' The timer is stopped first so that no Elapsed callback starts while the rest
                    ' is torn down.
                    If xCycleTimerCtrl.Enabled Then
                        xCycleTimerCtrl.Enabled = False
                    End If
                End If
                If Not _ReceivedBuffer Is Nothing Then
                    _ReceivedBuffer.Clear()
                End If

                '#2017-09-03  增加
                If Not _NetAdapter Is Nothing Then
                    ' The adapter is disposed only on an explicit Dispose, but the field is
                    ' dropped either way below.
                    _NetAdapter.Dispose()

                End If

            End If

        End If
        ' This sits outside both checks; after the first call the field is Nothing, so a repeated
        ' call does nothing here.
        If Not xCycleTimerCtrl Is Nothing Then
            xCycleTimerCtrl.Dispose()

        End If


        xCycleTimerCtrl = Nothing
        _ReceivedBuffer = Nothing
        mCommConfig = Nothing
        _NetAdapter = Nothing
        Me.disposedValue = True
    End Sub


    ' 添加此代码以正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' 初始化Comm
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function init() As HandleResult Implements ILifecycle.ISoldier.init
        Return HandleResult.mOKResult
    End Function

    Public Overridable Function run() As HandleResult Implements ILifecycle.ISoldier.run
        Return HandleResult.mOKResult
    End Function

    Protected Sub xCycleTimerCtrl_Elapsed(sender As Object, e As ElapsedEventArgs)
        If mHalt Then
            Return
        End If


    End Sub
    Private _timerLockObject As New Object
    ''' <summary>
    ''' Starting at 10 makes the first showCommInfo call reset the counter to 0.
    ''' </summary>
    Private _activeCount As Int32 = 10
    ''' <summary>
    ''' 在日志视图中显示操作
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub showCommInfo(Optional pMessage As String = "正在运行")
        ' After a reset, ten calls raise the counter from 0 to 10 and the eleventh resets it, so a
        ' reset comes once every eleven calls.
        If _activeCount >= 10 Then
            _activeCount = 0
            Return
        End If
        _activeCount += 1
    End Sub


    ''' <summary>
    ''' A Nothing configuration throws here when its GID is read.
    ''' </summary>
    Public Sub New(pParent As ModbusExport, pComConfig As ConfigModbusServer)
        _Parent = pParent
        mCommConfig = pComConfig
        Me.mGID = pComConfig.mGID

    End Sub

    Public Shared sModbusFunctionList As Byte() = New Byte() {1, 2, 3, 4}

    ''' <summary>
    ''' Matches the exact runtime type, so a value of any other type, such as Decimal, falls to the
    ''' warning branch, and a Nothing argument throws at GetType. Bytes come in BitConverter's
    ''' machine order: an Int32 gives 4 bytes and a Double gives 8.
    ''' </summary>
    Public Shared Function getByte(pObject As Object) As Byte()
        If pObject.GetType = GetType(Boolean) Then
            Return ModbusBinaryConverter.getBytes(CBool(pObject))
        ElseIf pObject.GetType = GetType(Byte) Then
            Return ModbusBinaryConverter.getBytes(CByte(pObject))
        ElseIf pObject.GetType = GetType(Single) Then
            Return ModbusBinaryConverter.getBytes(CSng(pObject))
        ElseIf pObject.GetType = GetType(Double) Then
            Return ModbusBinaryConverter.getBytes(CDbl(pObject))
        ElseIf pObject.GetType = GetType(UInt16) Then
            Return ModbusBinaryConverter.getBytes(CUShort(pObject))
        ElseIf pObject.GetType = GetType(Int16) Then
            Return ModbusBinaryConverter.getBytes(CShort(pObject))
        ElseIf pObject.GetType = GetType(Int32) Then
            Return ModbusBinaryConverter.getBytes(CInt(pObject))
        ElseIf pObject.GetType = GetType(UInt32) Then
            Return ModbusBinaryConverter.getBytes(CUInt(pObject))
        ElseIf pObject.GetType = GetType(Int64) Then
            Return ModbusBinaryConverter.getBytes(CLng(pObject))
        ElseIf pObject.GetType = GetType(UInt64) Then
            Return ModbusBinaryConverter.getBytes(CULng(pObject))
        Else
            MyHub.mLogHelper.writerDebug("检测到了非法数据类型" & pObject.GetType.ToString + "数据值为：" & pObject.ToString, System.Diagnostics.TraceEventType.Warning)
            ' New Byte(0) has one element, so an unsupported type yields a single zero byte.
            Return New Byte(0) {}
        End If
    End Function

    Public mGID As Guid

    Protected _Address As Integer

    Protected _NetAdapter As Lorvinix.ProtocolParse.ComAdapterBase
    Private _Parent As ModbusExport
    Public Property mHalt As Boolean Implements ILifecycle.ISoldier.mHalt


End Class
