' Packet record for Modbus traffic events. The constructor stores the TCP server configuration and
' copies its unit address into mSlaveAddress. The command, range and exception-code fields and the
' IPacket properties keep their defaults until callers set them.
Imports Lorvinix.ProtocolParse
Imports Lorvinix.ShareModule
Imports BelreMex

Public Class PacketModbusBase
    Implements IPacket

    Public mSlaveAddress As Byte

    Public Sub New(pCommConfig As ConfigModbusTcpServer)
        mCommConfig = pCommConfig
        ' A Nothing configuration throws here when its unit address is read.
        mSlaveAddress = pCommConfig.mCellAddress
    End Sub

    Public mCmd As Byte
    Public mBegin As Short
    Public mEnd As Short
    Public mExceptionCode As Byte
    ''' <summary>
    ''' Private, yet still reachable through the IPacket interface.
    ''' </summary>
    Private Property mBuffer As Byte() Implements IPacket.mBuffer
    Public Property mCommandKey As Object Implements IPacket.mCommandKey
    Public Property mImportant As Boolean Implements IPacket.mImportant
    Public Property mCommConfig As IComBaseConfig Implements IPacket.mCommConfig
    Public Property mTryCounter As Integer Implements IPacket.mTryCounter
    Public Property mIsProxyCommand As Boolean Implements IPacket.mIsProxyCommand

    Public Property mIOTime As DateTime Implements IPacket.mIOTime

    Public Function pack() As HandleResult Implements IPacket.pack
        Return Nothing
    End Function

    Public Function parse(pFrame As Byte()) As HandleResult Implements IPacket.parse
        Return Nothing
    End Function

    Public Function toHexString() As String Implements IPacket.toHexString
        Return Nothing
    End Function

    Public Sub Dispose() Implements IPacket.Dispose

    End Sub
End Class
