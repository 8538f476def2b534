' Defines the abstract base for a gauge that is both a lifecycle participant (init, run, halt,
' Dispose) and the target of protocol requests. The constructor creates the GaugeData record and
' stamps it with the address and a new Guid. mAddress, mGID and mCommConnection all read through
' that record, so it must stay set. Subclasses report results through four events via overridable
' raise helpers. The class also holds the one packet awaiting a reply, plus the lock a protocol
' uses around it. init clears the halt flag, and the first Dispose(True) sets it.
Imports Lorvinix.ShareModule
Imports BelreMex
Imports TorroFen.ProtocolBase

Public MustInherit Class GaugeBase
    Implements Lorvinix.ShareModule.ILifecycle.ISoldier, IProtocolRequest
    Public Event eStatusChanged As GaugeStatusChangedEventHandler
    Public Event eValueStatusChanged As GaugeValueStatusChangedEventHandler
    Public Event eValueReceived As GaugeValueReceivedEventHandler
    Public Event eMissionExecute As GaugeMissionEventHandler

    ''' <summary>
    ''' 上下文协议
    ''' </summary>
    ''' <remarks></remarks>
    Protected _contextProtocol As ProtocolBase
#Region "Class"
#Region "属性"
    Public Property mContextProtocol() As ProtocolBase
        Get
            Return _contextProtocol
        End Get
        Set(value As ProtocolBase)
            _contextProtocol = value
        End Set
    End Property
    ''' <summary>
    ''' 开始等待时间
    ''' </summary>
    ''' <remarks></remarks>
    Public mWaitTime As DateTime
    ''' <summary>
    ''' Stamps mWaitTime with the local Date.Now; nothing in this class reads it back, so any
    ''' elapsed-time check against it lives in the caller.
    ''' </summary>
    Public Sub beginWait()
        mWaitTime = Date.Now
    End Sub
    ''' <summary>
    ''' 是否是主级仪表
    ''' 一件检测中, f1有b1..b4
    ''' b1有k1..k4
    ''' 那么本属性就是表示f1仪表
    ''' </summary>
    ''' <remarks></remarks>
    Public mIsMainGauge As Boolean = True

    Protected _LevelStatus As String
#End Region


#Region "//串口、队列等;"
    ''' <summary>
    ''' 表示是该app直接控制通讯
    ''' 还是rpc方式让外部控制通信; 二束光纤一个接口时就是rpc方式,一个串口一束光纤也可以是rpc方式
    ''' </summary>
    ''' <remarks></remarks>
    Protected _IsCommDirectly As Boolean
    ''' <summary>
    ''' Overridable so a subclass can compute the answer itself; the base returns _IsCommDirectly,
    ''' which this class never assigns, so it is False unless a subclass sets the field.
    ''' </summary>
    Public Overridable ReadOnly Property mIsCommDirectly As Boolean
        Get
            Return _IsCommDirectly
        End Get

    End Property
    ''' <summary>
    ''' A separate lock from mRWLockWaitCommand; the base class never acquires either one itself.
    ''' </summary>
    Public mRWLock As New System.Threading.ReaderWriterLock

    ''' <summary>
    ''' 保留等待返回的命令;
    ''' 由state负责清空
    ''' </summary>
    ''' <remarks></remarks>
    Protected _RWLockCommand As System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Created on first read rather than in the constructor, so the field stays Nothing until
    ''' someone asks for it. Two first readers get the same lock: only one of them sets it.
    ''' </summary>
    Public ReadOnly Property mRWLockWaitCommand As System.Threading.ReaderWriterLock Implements IProtocolRequest.mRWLockWaitCommand
        Get
            If _RWLockCommand Is Nothing Then
                ' CompareExchange writes the new lock only while the field is still Nothing, so a
                ' racing reader's extra instance is dropped; the next line re-reads the field and
                ' returns the winner.
                System.Threading.Interlocked.CompareExchange(_RWLockCommand, New System.Threading.ReaderWriterLock, Nothing)
            End If
            Return _RWLockCommand
        End Get
    End Property

    ''' <summary>
    ''' Holds a single PacketProtocolBase, not a collection; assigning through mWaitCommandQueue
    ''' replaces any packet already waiting.
    ''' </summary>
    Protected _waitCommand As PacketProtocolBase
    Public Property mWaitCommandQueue() As PacketProtocolBase Implements IProtocolRequest.mWaitCommandQueue
        Get
            Return _waitCommand
        End Get
        Set(ByVal value As PacketProtocolBase)
            _waitCommand = value
        End Set
    End Property
#End Region


#Region "被监测仪器设置"
    ''' <summary>
    ''' 由于容器使用时,需要区分仪表类型(熔剂/药液/U形罩) 
    ''' 而仪表本身的address已经有编号概念,便又定义了另一个编号; 
    ''' 该编号属性不是通信过程使用的仪表编号,仪表只使用address.不要混淆了;
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property mAddress As Integer Implements IProtocolRequest.mAddress
        Get
            ' Reads through mData, so if mData is ever set to Nothing this throws
            ' NullReferenceException, as do mGID and mCommConnection.
            Return mData.fGaugeAddress
        End Get
    End Property

    ''' <summary>
    ''' Assigned in the constructor; replacing it swaps the address, Guid and connection flag seen
    ''' through mAddress, mGID and mCommConnection all at once.
    ''' </summary>
    Public Property mData As GaugeData
        Get
            Return _Data
        End Get
        Set(ByVal value As GaugeData)
            _Data = value
        End Set
    End Property

    Public ReadOnly Property mInitOK As Boolean
        Get
            Return _InitOK
        End Get
    End Property

    Public ReadOnly Property mHalt() As Boolean Implements Lorvinix.ShareModule.ILifecycle.ISoldier.mHalt
        Get
            Return _Halt
        End Get
    End Property
#End Region

    Private _Data As TorroFen.GaugeData
    Private _Halt As Boolean
    ''' <summary>
    ''' Stored on the shared GaugeData rather than on the gauge, so anyone holding the same
    ''' GaugeData sees the same connection flag.
    ''' </summary>
    Public Property mCommConnection As Boolean
        Get
            Return mData.mConnect
        End Get
        Set(ByVal value As Boolean)
            mData.mConnect = value
        End Set
    End Property


#End Region
    Private _InitOK As Boolean

    Private _GaugePriorityNormalWait As Integer
    Private _GaugePriorityHandWait As Integer
#Region "手动测量,dis安装浓度"
    Public mDensityMeasureType As EnumDensityMeasureType
    Public mPressMeasureType As EnumPressMeasureType

    ''' <summary>
    ''' 是否测量火焰密度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property fHIMSDensityOn() As Boolean
        Get
            ' Treats mDensityMeasureType as bit flags; this tests the bit worth 4, e.g. a value of
            ' 12 makes both this and fHTGDensityOn True, while 4 makes only this one True.
            Return (mDensityMeasureType And 4) > 0
        End Get
    End Property
    ''' <summary>
    ''' 是否测量还原度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property fHTGDensityOn() As Boolean
        Get
            ' Tests the bit worth 8; e.g. a value of 8 gives True here and False for
            ' fHIMSDensityOn.
            Return (mDensityMeasureType And 8) > 0
        End Get
    End Property
#End Region

#Region "//查询状态以及查询处理完毕后的事件;"
    Public mCommunicationName As String
    ''' <summary>
    ''' 仪器的各种结果量
    ''' </summary>
    ''' <param name="pValueType"></param>
    ''' <param name="pValue"></param>
    ''' <remarks></remarks>
    Public Overridable Sub raiseEventValueReceivedHandler(ByVal pValueType As EnumGaugeValueType, _
                                                          ByVal pValue As Object)
        ' RaiseEvent with no subscribers does nothing, but the args object is still built on every
        ' call.
        RaiseEvent eValueReceived(Me, New GaugeValueReceivedEventArgs(pValueType, pValue))
    End Sub

    ''' <summary>
    ''' 外界设置的任务,如查看探头状态
    ''' </summary>
    ''' <param name="pstatus"></param>
    ''' <param name="pmessage"></param>
    ''' <param name="pmessageStatus"></param>
    ''' <param name="puserData"></param>
    ''' <remarks></remarks>
    Public Overridable Sub raiseEventMissionHandler(ByVal pstatus As EnumGaugeMission, _
                                                     ByVal pmessage As String, _
                                                    ByVal pmessageStatus As EnumMessageStatus, _
                                                     ByVal puserData As Object)

        ' Overload that also passes caller-defined puserData through to handlers; the next
        ' overload omits it.
        RaiseEvent eMissionExecute(Me, New GaugeMissionEventArgs(pstatus, pmessage, pmessageStatus, puserData))
    End Sub


    Public Overridable Sub raiseEventMissionHandler(ByVal pstatus As EnumGaugeMission, _
                                                     ByVal pmessage As String, _
                                                    ByVal pmessageStatus As EnumMessageStatus)
        RaiseEvent eMissionExecute(Me, New GaugeMissionEventArgs(pstatus, pmessage, pmessageStatus))
    End Sub
    ''' <summary>
    ''' 仪表状态
    ''' </summary>
    ''' <param name="pStatus"></param>
    ''' <param name="pMessage"></param>
    ''' <remarks></remarks>
    Public Overridable Sub raiseEventStatusChanged(ByVal pStatus As EMGaugeStatus, _
                                                   ByVal pMessage As String)
        ' All four raise helpers pass Me as the sender, so handlers can cast the sender back to
        ' the gauge.
        RaiseEvent eStatusChanged(Me, New GaugeStatusChangedEventArgs(pStatus, pMessage))
    End Sub

    ''' <summary>
    ''' 仪表的某个测量值的状态
    ''' </summary>
    ''' <param name="pValueType"></param>
    ''' <remarks></remarks>
    Public Overridable Sub raiseEventValueStatusChanged(ByVal pValueType As EnumGaugeValueType, _
                                                              ByVal pValueStatus As String)
        RaiseEvent eValueStatusChanged(Me, New GaugeValueStatusChangedEventArgs(pValueType, pValueStatus))
    End Sub
#End Region

    Function checkPriority() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every instance gets its own Guid, so two gauges built with the same address still differ in
    ''' mGID.
    ''' </summary>
    Public Sub New(ByVal pGaugeAddress As Integer)
        mData = New GaugeData
        mData.fGaugeAddress = pGaugeAddress
        mData.mGID = Guid.NewGuid
    End Sub

    Public Overridable Function init() As Lorvinix.ShareModule.HandleResult Implements Lorvinix.ShareModule.ILifecycle.ISoldier.init
        ' Clearing _Halt here lets a gauge halted by Dispose report mHalt False again; an override
        ' that skips MyBase.init leaves _Halt unchanged.
        _Halt = False
        Return Lorvinix.ShareModule.HandleResult.mOKResult
    End Function

    Public Overridable Function run() As Lorvinix.ShareModule.HandleResult Implements Lorvinix.ShareModule.ILifecycle.ISoldier.run

    End Function

#Region "recycle"
    Private disposedValue As Boolean = False        ' 检测冗余的调用

    ' 释放未托管的资源
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call with disposing True sets _Halt; disposedValue is set True after
        ' either branch, so every later call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                _Halt = True

            End If

        End If
        Me.disposedValue = True
    End Sub

#Region "State Class Interface"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放在上面的 Dispose(disposing as Boolean) 中。
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since Dispose(True)
        ' has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region


    ''' <summary>
    ''' Fixed at construction by Guid.NewGuid unless mData itself is replaced.
    ''' </summary>
    Public ReadOnly Property mGID() As Guid Implements IProtocolRequest.mGID
        Get
            Return mData.mGID
        End Get
    End Property

    Public Overridable Function getMeasureInfo() As String
        ' The base returns an empty string; subclasses override this to describe what they
        ' measure.
        Return ""
    End Function
End Class

#Region "value类和状态类的定义"

#Region "定义数据状态类和数值状态类值等;"

    Public Class GaugeValueReceivedEventArgs
        Inherits System.EventArgs

        Public mGaugeValueType As BelreMex.EnumGaugeValueType
        ''' <summary>
        ''' Held as Object, so handlers must cast it according to mGaugeValueType.
        ''' </summary>
        Public mValue As Object
        Public Sub New(ByVal pGaugeValueType As EnumGaugeValueType, _
                       ByVal pGaugeValue As Object)
            mGaugeValueType = pGaugeValueType
            mValue = pGaugeValue
        End Sub
    End Class
#End Region
#End Region
