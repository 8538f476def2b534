' Serves Modbus TCP from MyHub's data store. init turns the configured IP bytes and port into a
' TcpListener without starting it. run starts a dedicated thread that starts the listener, creates
' a ModbusTcpSlave with the configured unit address, attaches the store and event handlers, and
' then parks. Every request and every store read is reported through MyHub's comm IO event.
' Dispose detaches from the store, stops the listener and aborts the thread before the base
' cleanup.
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Lorvinix.ShareModule
Imports Lorvinix.ProtocolParse
Imports Modbus.Device
Imports BelreMex

''' <summary>
''' Modbus Tcp版本
''' </summary>
''' <remarks></remarks>
Public Class ModbusProtocolTcp
    Inherits ModbusProtocolBase

#Region "IDisposable Support"

    Private mSlave As ModbusSlave
    Private mTcpListener As TcpListener
    Private mRunThread As Thread


    Public Sub reportAnswer()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not mSlave Is Nothing Then
                ' The data store is MyHub's and outlives this channel.
                RemoveHandler mSlave.DataStore.DataStoreReadFrom, AddressOf modbusRead
                mSlave.Dispose()
            End If
            If Not mTcpListener Is Nothing Then
                mTcpListener.Stop()
            End If
            If Not mRunThread Is Nothing Then
                ' Abort wakes the parked thread with ThreadAbortException, which runThread logs as
                ' a stop.
                mRunThread.Abort()
            End If
        End If
        mSlave = Nothing
        mTcpListener = Nothing
        mRunThread = Nothing
        ' Base cleanup runs last, after the slave and listener are gone, and it drops the
        ' configuration that mTCPConfig reads.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    Public Sub New(pParent As ModbusExport, pComConfig As ConfigModbusTcpServer)
        MyBase.New(pParent, pComConfig)


    End Sub
    ''' <summary>
    ''' 通道配置
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property mTCPConfig As ConfigModbusTcpServer
        Get
            ' The cast throws if setComConfig was given a configuration that is not a
            ' ConfigModbusTcpServer.
            Return CType(Me.mCommConfig, ConfigModbusTcpServer)
        End Get
    End Property

    Public Overrides Function init() As HandleResult
        Dim lRet As HandleResult
        If mCommConfig Is Nothing Then
            lRet = Lorvinix.ShareModule.HandleResult.createNotOKResult(EMHandleResult.handleFail, "ModbusTcp配置无效")
        Else
            Dim localIP As HandleInfoResult(Of Byte()) = mTCPConfig.getIPByte
            If localIP.mResult <> EMHandleResult.handleOK Then
                lRet = Lorvinix.ShareModule.HandleResult.createNotOKResult(localIP.mResult, localIP.mInfo)
            Else

                ' The array length picks the address family; for example, 4 bytes give an IPv4
                ' address.
                Dim lHostAddress As IPAddress = New IPAddress(localIP.mValue)
                ' The listener is only created here and starts on the run thread, so a busy port
                ' surfaces there rather than in init's result.
                mTcpListener = New TcpListener(lHostAddress, mCommConfig.mCommPort)

                lRet = MyBase.init
            End If

        End If
        Return lRet
    End Function

    Public Overrides Function run() As HandleResult
        ' Returns OK as soon as the thread starts; startup failures are reported on that thread,
        ' not in this result.
        mRunThread = New Thread(AddressOf runThread)
        mRunThread.Start()
        Return HandleResult.mOKResult
    End Function
    Private Sub runThread()
        Try
            mTcpListener.Start()
            mSlave = ModbusTcpSlave.CreateTcp(mTCPConfig.mCellAddress, mTcpListener)
            ' The read handler is attached to this store after assignment, and Dispose removes it
            ' again.
            mSlave.DataStore = MyHub.mModbusData
            AddHandler mSlave.DataStore.DataStoreReadFrom, AddressOf modbusRead
            AddHandler mSlave.ModbusSlaveRequestReceived, AddressOf requestReceived
            mSlave.Listen()

            ' Parks the thread until Dispose aborts it.
            Thread.Sleep(Timeout.Infinite)
        Catch ex As ThreadAbortException
            MyHub.mLogHelper.writerDebug("Modbus Tcp服务退出!", Diagnostics.TraceEventType.Stop)
        Catch ex As Exception
            ' Any other failure, such as a port already in use, is logged and shown in a message
            ' box, and ends the thread, leaving the slave without a worker.
            MyHub.mLogHelper.writerDebug("Modbus Tcp服务启动失败:" & ex.Message, Diagnostics.TraceEventType.Error)
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub requestReceived(sender As Object, e As Modbus.Device.ModbusSlaveRequestEventArgs)
        ' The packet is built from the channel configuration, so its slave address is the same
        ' unit address passed to CreateTcp, and it is raised as received traffic.
        Dim nPacket As New PacketModbusBase(CType(mCommConfig, ConfigModbusTcpServer))
        MyHub.mEvent.raiseCommIOEvent(EMCommMessageClass.receive, nPacket, "")
    End Sub

    Public Shared Function GetBytes(pSingle As Single) As Byte()
        Return BitConverter.GetBytes(pSingle)
    End Function
    Private Sub modbusRead(sender As Object, e As Modbus.Data.DataStoreEventArgs)
        ' A read from the data store is reported the same way, as sent traffic.
        Dim nPacket As New PacketModbusBase(CType(mCommConfig, ConfigModbusTcpServer))
        MyHub.mEvent.raiseCommIOEvent(EMCommMessageClass.send, nPacket, "")
    End Sub

End Class
