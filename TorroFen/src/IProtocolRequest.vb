''' <summary>
''' A party that queues a request for ProtocolBase.sendWaitCommand: its lock, its queued packet and
''' its identity. ProtocolBase (the CIU) and GaugeBase (a gauge) implement it.
''' </summary>
Public Interface IProtocolRequest
    ReadOnly Property mRWLockWaitCommand As System.Threading.ReaderWriterLock
    Property mWaitCommandQueue As PacketProtocolBase
    ReadOnly Property mGID As Guid
    ReadOnly Property mAddress As Integer
End Interface
