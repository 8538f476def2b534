''' <summary>
''' Event data that pairs a protocol packet with an error, wrapping the message text in a new
''' Exception.
''' </summary>
Public Class ProtocolErrorDataEventArgs
    Inherits EventArgs

    Public mCommandData As PacketProtocolBase
    Public mException As System.Exception

    Public Sub New(pCommandData As PacketProtocolBase, pMessage As String)
        mCommandData = pCommandData
        mException = New System.Exception(pMessage)
    End Sub

End Class
