''' <summary>
''' Modbus输出通道配置. mDeviceAddress is the address the server listens on and mCommPort its port.
''' </summary>
Public Class ConfigModbusServer
    Implements IComBaseConfig
    Public Property mGID As Guid = Guid.NewGuid Implements IComBaseConfig.mGID
    Public Property mName As String Implements IComBaseConfig.mName
    Public Property mDisable As Boolean Implements IComBaseConfig.mDisable
    ''' <summary>
    ''' True hides the switch between live and test values.
    ''' </summary>
    Public Property mDisableTestValue As Boolean
    Public Property mProtocolType As EMCommDevProtocol
    Public Property mDeviceAddress As String
    Public Property mCommPort As Integer
End Class

''' <summary>
''' Modbus TCP 从站配置, read from its own JSON file beside ComListConfig.js.
''' </summary>
Public Class ConfigModbusTcpServer
    Inherits ConfigModbusServer
    Public Const cFileName As String = "ModbusTcpServer.js"
    ''' <summary>
    ''' Modbus 单元号 (unit id).
    ''' </summary>
    Public Property mCellAddress As Byte

    Public Sub New()
        mProtocolType = EMCommDevProtocol.ModbusTcpServer
    End Sub

    ''' <summary>
    ''' The bytes of mDeviceAddress (4 for IPv4, 16 for IPv6), or not OK when it does not parse.
    ''' </summary>
    Public Function getIPByte() As HandleInfoResult(Of Byte())
        Dim xAddress As IPAddress = Nothing
        If Not IPAddress.TryParse(mDeviceAddress, xAddress) Then
            Return HandleInfoResult(Of Byte()).createNotOKResult(EMHandleResult.handleFail, "无效的IP地址:" & mDeviceAddress)
        End If
        Return HandleInfoResult(Of Byte()).createOKResult(xAddress.GetAddressBytes)
    End Function

    Public Shared Function read(Optional pFile As String = cFileName) As HandleInfoResult(Of ConfigModbusTcpServer)
        Return ConfigJSONBase(Of ConfigModbusTcpServer).read(pFile)
    End Function
End Class
