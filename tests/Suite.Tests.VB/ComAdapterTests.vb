' The serial adapter over a socat pty pair (PtyLine).
Public Class ComAdapterTests
    ''' <summary>
    ''' Parity and flow control keep their defaults, None, so both ends use 9600 baud, 8 data bits,
    ''' 1 stop bit.
    ''' </summary>
    Private Shared Function config(pPort As String) As ConfigRalteRia
        Return New ConfigRalteRia With {.mCommPort = pPort, .baudRate = 9600, .dataBits = 8, .stopBits = IO.Ports.StopBits.One}
    End Function

    Private Shared Function collect(pReceived As List(Of Byte)) As DGReceiveData
        ' Each adapter calls this on its own read thread, so the list is locked here and in
        ' received.
        Return Sub(pChunk)
                   SyncLock pReceived
                       pReceived.AddRange(pChunk)
                   End SyncLock
               End Sub
    End Function

    Private Shared Function received(pReceived As List(Of Byte), pCount As Integer) As Byte()
        ' The bytes may arrive in more than one chunk, so this waits until the count reaches
        ' pCount.
        waitUntil(Function()
                      SyncLock pReceived
                          Return pReceived.Count >= pCount
                      End SyncLock
                  End Function)
        SyncLock pReceived
            Return pReceived.ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub CarriesBytesBothWaysOverPtyPair()
        Dim lineEnd As String = Nothing, devEnd As String = Nothing
        ' ptyPair returns the socat process and fills both device paths; bytes written on one end
        ' arrive at the other.
        Dim socat = ptyPair(lineEnd, devEnd)
        Dim recvLine As New List(Of Byte), recvDev As New List(Of Byte)
        Dim lineAdapter As New ComAdapterBase(config(lineEnd), collect(recvLine))
        Dim devAdapter As New ComAdapterBase(config(devEnd), collect(recvDev))
        Try
            lineAdapter.init() : lineAdapter.run()
            devAdapter.init() : devAdapter.run()
            Assert.False(lineAdapter.disConnected)

            ' Six bytes sent on one end must arrive unchanged, in order, at the other adapter.
            lineAdapter.sendData({2, 82, 54, 54, 3, 13})
            Assert.Equal(New Byte() {2, 82, 54, 54, 3, 13}, received(recvDev, 6))
            devAdapter.sendData({2, 68, 49, 3})
            Assert.Equal(New Byte() {2, 68, 49, 3}, received(recvLine, 4))
        Finally
            ' Dispose halts each read thread and closes its port before socat is stopped.
            lineAdapter.Dispose()
            devAdapter.Dispose()
            [stop](socat)
        End Try
    End Sub

    <Fact>
    Public Sub MissingPortIsAnErrorOnRun()
        ' A null receiver is allowed because readLoop checks for it.
        Dim adapter = New ComAdapterBase(config("/tmp/no-such-tty-" & Guid.NewGuid().ToString("N")), Nothing)
        adapter.init()
        Assert.ThrowsAny(Of IO.IOException)(Function() adapter.run())
        ' The port was never opened, so the adapter still reports itself disconnected.
        Assert.True(adapter.disConnected)
        adapter.Dispose()
    End Sub
End Class
