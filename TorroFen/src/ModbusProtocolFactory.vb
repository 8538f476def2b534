Imports BelreMex
Imports Lorvinix.ProtocolParse
Imports Lorvinix.ShareModule
Imports System.IO.Ports
Imports System.Net.Sockets

''' <summary>
''' Modbusd协议工厂
''' </summary>
''' <remarks></remarks>
Public Class ModbusProtocolFactory
    Public Function make(pParent As ModbusExport, pConfig As ConfigModbusServer) As HandleInfoResult(Of ModbusProtocolBase)
        ' Only ModbusTcpServer is supported, and any other type returns handleFail, which init skips.
        ' The CType throws if the configuration object is not a ConfigModbusTcpServer.
        If pConfig.mProtocolType = EMCommDevProtocol.ModbusTcpServer Then
            Return New HandleInfoResult(Of ModbusProtocolBase)(EMHandleResult.handleOK, New ModbusProtocolTcp(pParent, CType(pConfig, ConfigModbusTcpServer)))
        Else
            Return New HandleInfoResult(Of ModbusProtocolBase)(EMHandleResult.handleFail, "未配置的协议类型")
        End If

    End Function
End Class
