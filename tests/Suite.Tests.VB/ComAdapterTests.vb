Imports System.Diagnostics
Imports System.Threading
Imports Lorvinix.ProtocolParse

' Serial line: a socat pty pair; the process needs stubs/serial/libptyserial.so in LD_PRELOAD
' (test.sh sets it) for Mono's SerialPort to open a pty.
Public Class ComAdapterTests
    Private Class LineConfig
        Implements ISerialPortClientConfig
        Public Property mGID As Guid Implements IComBaseConfig.mGID
        Public Property mName As String Implements IComBaseConfig.mName
        Public Property mDisable As Boolean Implements IComBaseConfig.mDisable
        Public Property mDeviceAddress As String Implements ISerialPortClientConfig.mDeviceAddress
        Public Property mCommPort As String Implements ISerialPortClientConfig.mCommPort
        Public Property mRetry As UShort Implements ISerialPortClientConfig.mRetry
        Public Property mIntervalMSecond As UInteger Implements ISerialPortClientConfig.mIntervalMSecond
        Public Property baudRate As Integer = 9600 Implements ISerialPortClientConfig.baudRate
        Public Property parity As IO.Ports.Parity = IO.Ports.Parity.None Implements ISerialPortClientConfig.parity
        Public Property dataBits As Integer = 8 Implements ISerialPortClientConfig.dataBits
        Public Property stopBits As IO.Ports.StopBits = IO.Ports.StopBits.One Implements ISerialPortClientConfig.stopBits
        Public Property flowCtrl As IO.Ports.Handshake = IO.Ports.Handshake.None Implements ISerialPortClientConfig.flowCtrl
    End Class

    Private Shared Sub add(pReceived As List(Of Byte), pChunk As Byte())
        SyncLock pReceived
            pReceived.AddRange(pChunk)
        End SyncLock
    End Sub

    Private Shared Function waitFor(pReceived As List(Of Byte), pCount As Integer) As Byte()
        Dim sw = Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < 5000
            SyncLock pReceived
                If pReceived.Count >= pCount Then Return pReceived.ToArray()
            End SyncLock
            Thread.Sleep(20)
        Loop
        SyncLock pReceived
            Return pReceived.ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub CarriesBytesBothWaysOverPtyPair()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "pty" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim lineEnd = IO.Path.Combine(dir, "line"), devEnd = IO.Path.Combine(dir, "dev")
        Dim socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={lineEnd} pty,raw,echo=0,link={devEnd}") With {.UseShellExecute = False})
        Dim recvLine As New List(Of Byte), recvDev As New List(Of Byte)
        Dim lineAdapter As ComAdapterBase = Nothing, devAdapter As ComAdapterBase = Nothing
        Try
            Dim sw = Stopwatch.StartNew()
            Do Until (IO.File.Exists(lineEnd) AndAlso IO.File.Exists(devEnd)) OrElse sw.ElapsedMilliseconds > 5000
                Thread.Sleep(20)
            Loop
            lineAdapter = New ComAdapterBase(New LineConfig With {.mCommPort = lineEnd}, Sub(b) add(recvLine, b))
            devAdapter = New ComAdapterBase(New LineConfig With {.mCommPort = devEnd}, Sub(b) add(recvDev, b))
            lineAdapter.init() : lineAdapter.run()
            devAdapter.init() : devAdapter.run()
            Assert.False(lineAdapter.disConnected)

            lineAdapter.sendData({2, 82, 54, 54, 3, 13})
            Assert.Equal(New Byte() {2, 82, 54, 54, 3, 13}, waitFor(recvDev, 6))
            devAdapter.sendData({2, 68, 49, 3})
            Assert.Equal(New Byte() {2, 68, 49, 3}, waitFor(recvLine, 4))
        Finally
            If lineAdapter IsNot Nothing Then lineAdapter.Dispose()
            If devAdapter IsNot Nothing Then devAdapter.Dispose()
            socat.Kill()
            socat.WaitForExit()
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub MissingPortIsAnErrorOnRun()
        Dim adapter = New ComAdapterBase(New LineConfig With {.mCommPort = "/tmp/no-such-tty-" & Guid.NewGuid().ToString("N")}, Nothing)
        adapter.init()
        Assert.ThrowsAny(Of IO.IOException)(Function() adapter.run())
        Assert.True(adapter.disConnected)
        adapter.Dispose()
    End Sub
End Class
