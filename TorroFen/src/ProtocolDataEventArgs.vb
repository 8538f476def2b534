' Event data that carries a parsed JSW reply and its configuration; the constructor leaves
' mException unset.
Imports BelreMex

Public Class ProtocolDataEventArgs
    Inherits EventArgs

    Public mCommandData As PacketJSWResponse
    Public mConfig As ConfigRalteRia
    Public mException As System.Exception

    Public Sub New(pCommandData As PacketJSWResponse, pConfig As ConfigRalteRia)
        mCommandData = pCommandData
        mConfig = pConfig
    End Sub

End Class
