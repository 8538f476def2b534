' Passes the serial configuration and receive-data callback unchanged to ComAdapterBase, adding
' nothing else.
Imports BelreMex
Imports Lorvinix.ProtocolParse

Public Class TankCommunicationAdapter
    Inherits ComAdapterBase

    Public Sub New(pComConfig As Lorvinix.ProtocolParse.ISerialPortClientConfig, pReceiveDataCaller As DGReceiveData)
        MyBase.New(pComConfig, pReceiveDataCaller)
    End Sub

End Class
