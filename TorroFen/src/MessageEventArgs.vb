''' <summary>
''' Event payloads: MessageEventArgs carries a text message, and SendEventArgs keeps an outgoing
''' packet plus a copy of its mBufferString, so a null packet throws.
''' </summary>
Public Class MessageEventArgs
    Inherits EventArgs
    Public Property mMessage As String
    Sub New(pMessage As String)
        mMessage = pMessage
    End Sub
End Class

Public Class SendEventArgs
    Inherits EventArgs
    Public Property mPacketRequest As PacketProtocolBase
    Public Property mRequestString As String
    Sub New(ByVal pPacket As PacketProtocolBase)
        mPacketRequest = pPacket
        mRequestString = pPacket.mBufferString
    End Sub
End Class
