' Runs the program's Modbus output as one lifecycle unit. init reads a single Modbus TCP server
' configuration and asks ModbusProtocolFactory for a channel for each enabled entry. It links each
' channel back to this manager, sets its configuration and initialises it, and run then starts
' every collected channel. Dispose raises the halt flag, disposes and clears the channels and
' configuration, and reports progress through MyHub's message event. Two shared helpers give each
' Modbus data type's numeric range as Double.
Imports System.Net.Sockets
Imports BelreMex
Imports System.IO.Ports
Imports Lorvinix.ShareModule
Imports Lorvinix.ProtocolParse

''' <summary>
''' Modbus数据输出模块
''' </summary>
''' <remarks></remarks>
Public Class ModbusExport
    Implements ILifecycle.ISoldier

    ''' <summary>
    ''' modbus协议管理,一个通信设置一个
    ''' </summary>
    ''' <remarks></remarks>
    Private _ProtocolList As List(Of ModbusProtocolBase)

    ''' <summary>
    ''' Returns the live list itself, not a copy, so anything added here is run and disposed by this
    ''' manager; it is Nothing after Dispose until init runs again.
    ''' </summary>
    Public ReadOnly Property mProtocolList As List(Of ModbusProtocolBase)
        Get
            Return _ProtocolList
        End Get
    End Property
    ''' <summary>
    ''' After a successful init it holds exactly one entry, the value read from
    ''' ConfigModbusTcpServer.
    ''' </summary>
    Public mCommConfigList As List(Of ConfigModbusServer)

    Sub New()
        _ProtocolList = New List(Of ModbusProtocolBase)


    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The halt flag goes up before any channel is disposed, and init sets it back to
                ' False.
                mHalt = True
                MyHub.mEvent.raiseMessageShowEvent(Me, "Modbus输出正在关闭...", EMMessageStatus.common, EMMessageShowLocation.none)
                If Not _ProtocolList Is Nothing Then
                    ' Each channel releases its own listener, thread and timer, so the list is
                    ' cleared only after every channel has been disposed.
                    For Each m As ModbusProtocolBase In _ProtocolList
                        m.Dispose()
                    Next
                    _ProtocolList.Clear()
                End If
                If Not mCommConfigList Is Nothing Then
                    mCommConfigList.Clear()
                End If
                MyHub.mEvent.raiseMessageShowEvent(Me, "Modbus输出已经关闭...", EMMessageStatus.common, EMMessageShowLocation.none)
            End If

        End If
        ' These run even when disposing is False, in which case the lists are dropped without
        ' disposing the channels.
        _ProtocolList = Nothing
        mCommConfigList = Nothing
        Me.disposedValue = True
    End Sub


    ' 添加此代码以正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub loadData()
        '管理的Modbus网络就是一个
    End Sub
    Public Function init() As Lorvinix.ShareModule.HandleResult Implements Lorvinix.ShareModule.ILifecycle.ISoldier.init
        Dim lConfigResult = ConfigModbusTcpServer.read
        ' A failed read stops init before any channel exists and passes on the read's result code
        ' and message.
        If lConfigResult.mResult <> EMHandleResult.handleOK Then
            Return HandleResult.createNotOKResult(lConfigResult.mResult, lConfigResult.mInfo)
        End If
        '只能使用一个modbus配置
        mCommConfigList = New List(Of ConfigModbusServer) From {lConfigResult.mValue}
        ' Dispose drops the protocol list, so an init after it starts a new one.
        If _ProtocolList Is Nothing Then _ProtocolList = New List(Of ModbusProtocolBase)

        Dim lProtocolFactory As New ModbusProtocolFactory
        For Each Item In mCommConfigList
            ' A disabled entry creates no channel, so with the single configuration disabled init
            ' still succeeds and run starts nothing.
            If Item.mDisable Then Continue For '此通道设置为不可用 
            ' A factory failure is logged and skipped, and init still returns OK.
            Dim lRes = lProtocolFactory.make(Me, Item)
            If lRes.mResult = EMHandleResult.handleOK Then
                Dim nProtocol = lRes.mValue
                ' The manager and configuration are set before init because the TCP channel's init
                ' builds its listener from that configuration.
                nProtocol.mManager = Me
                nProtocol.setComConfig(Item)
                nProtocol.init()
                '加入工厂
                Me.mProtocolList.Add(nProtocol)
            Else
                MyHub.mLogHelper.writerDebug("Modbus输出通道创建失败:" & lRes.mInfo, TraceEventType.Warning)
            End If
        Next
        mHalt = False
        Return HandleResult.mOKResult


    End Function

    Public Function run() As HandleResult Implements ILifecycle.ISoldier.run
        ' Each TCP channel's run returns as soon as its own thread starts. After a Dispose with no
        ' new init, the list is Nothing and this loop throws.
        For Each lProtocol In Me.mProtocolList
            lProtocol.run()
        Next
        ' Clearing the flag lets a later Dispose repeat the full shutdown for channels started
        ' after an earlier Dispose.
        disposedValue = False

        Return HandleResult.mOKResult
    End Function

    Public Property mHalt As Boolean Implements ILifecycle.ISoldier.mHalt
    Public Property mInitOK As Boolean
    ''' <summary>
    ''' Lower bound of a type as Double: a discrete input maps False to 0, the raw register types
    ''' use Double.MinValue, and any unlisted type falls back to the Int16 bound, -32768.
    ''' </summary>
    Public Shared Function getMinValueByType(pDataType As EMModubsDataType) As Double
        Dim ivalue As Double
        Select Case pDataType

            Case EMModubsDataType.DISCRET_INPUT
                ivalue = Convert.ToDouble(False)
            Case EMModubsDataType.INPUT_REGISTER, EMModubsDataType.HOLDING_REGISTER
                ivalue = Double.MinValue
            Case EMModubsDataType.Int16
                ivalue = Convert.ToDouble(Int16.MinValue)
            Case EMModubsDataType.Int32
                ivalue = Convert.ToDouble(Int32.MinValue)
            Case EMModubsDataType.Single, EMModubsDataType.PLCF
                ivalue = Convert.ToDouble(System.Single.MinValue)
            Case EMModubsDataType.UInt16
                ivalue = Convert.ToDouble(UInt16.MinValue)
            Case EMModubsDataType.UInt32
                ivalue = Convert.ToDouble(UInt32.MinValue)
            Case Else
                ivalue = Convert.ToDouble(Int16.MinValue)
        End Select
        Return ivalue
    End Function
    ''' <summary>
    ''' Mirrors getMinValueByType: True gives 1, UInt16 gives 65535, UInt32 gives 4294967295, Single
    ''' and PLCF give Single.MaxValue widened to Double, and unlisted types get 32767.
    ''' </summary>
    Public Shared Function getMaxValueByType(pDataType As EMModubsDataType) As Double
        Dim ivalue As Double
        Select Case pDataType

            Case EMModubsDataType.DISCRET_INPUT
                ivalue = Convert.ToDouble(True)
            Case EMModubsDataType.INPUT_REGISTER, EMModubsDataType.HOLDING_REGISTER
                ivalue = Double.MaxValue
            Case EMModubsDataType.Int16
                ivalue = Convert.ToDouble(Int16.MaxValue)
            Case EMModubsDataType.Int32
                ivalue = Convert.ToDouble(Int32.MaxValue)
            Case EMModubsDataType.Single, EMModubsDataType.PLCF
                ivalue = Convert.ToDouble(System.Single.MaxValue)
            Case EMModubsDataType.UInt16
                ivalue = Convert.ToDouble(UInt16.MaxValue)
            Case EMModubsDataType.UInt32
                ivalue = Convert.ToDouble(UInt32.MaxValue)
            Case Else
                ivalue = Convert.ToDouble(Int16.MaxValue)
        End Select
        Return ivalue
    End Function
End Class
