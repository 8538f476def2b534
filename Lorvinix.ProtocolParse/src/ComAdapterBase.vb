''' <summary>
''' A communication link: init prepares it, run opens it and starts reading, halt stops it.
''' </summary>
Public MustInherit Class IOAdapterBase
    Implements IDisposable

    ''' <summary>
    ''' True when the link runs over a backup port; the serial adapter has none.
    ''' </summary>
    Public Property mIsBackup As Boolean
    ''' <summary>
    ''' The serial adapter also uses this to name its read thread.
    ''' </summary>
    Public MustOverride ReadOnly Property portName As String
    ''' <summary>
    ''' For the serial adapter this stays true until run has opened the port.
    ''' </summary>
    Public MustOverride ReadOnly Property disConnected As Boolean
    Public MustOverride Function init() As HandleResult
    Public MustOverride Function run() As HandleResult
    Public MustOverride Sub halt()
    Public MustOverride Sub sendData(pData As Byte())
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose
End Class

''' <summary>
''' Serial-port link. Reads on a thread of its own (Mono never raises DataReceived) and hands
''' each chunk read to the receiver. run throws when the port cannot be opened.
''' </summary>
Public Class ComAdapterBase
    Inherits IOAdapterBase

    Protected mConfig As ISerialPortClientConfig
    Protected mReceiveDataCaller As DGReceiveData
    Protected mSerialPort As IO.Ports.SerialPort
    ''' <summary>
    ''' Each run creates a new thread, and halt waits for the current one.
    ''' </summary>
    Private _readThread As Threading.Thread
    ''' <summary>
    ''' readLoop checks this on each pass. run sets it to false before the thread starts, so a link
    ''' can run again after halt.
    ''' </summary>
    Private _halt As Boolean

    Public Sub New(pComConfig As ISerialPortClientConfig, pReceiveDataCaller As DGReceiveData)
        mConfig = pComConfig
        mReceiveDataCaller = pReceiveDataCaller
    End Sub

    Public Overrides ReadOnly Property portName As String
        Get
            Return mConfig.mCommPort
        End Get
    End Property

    Public Overrides ReadOnly Property disConnected As Boolean
        Get
            Return mSerialPort Is Nothing OrElse Not mSerialPort.IsOpen
        End Get
    End Property

    Public Overrides Function init() As HandleResult
        mSerialPort = New IO.Ports.SerialPort(mConfig.mCommPort, mConfig.baudRate, mConfig.parity, mConfig.dataBits, mConfig.stopBits)
        mSerialPort.Handshake = mConfig.flowCtrl
        ' While no data arrives, Read throws TimeoutException every 200 ms, so the loop rechecks
        ' _halt and halt's one-second Join can return.
        mSerialPort.ReadTimeout = 200
        Return HandleResult.mOKResult
    End Function

    Public Overrides Function run() As HandleResult
        ' Open throws, as IOException for a missing port, straight out of run; no thread starts
        ' and disConnected stays true.
        If mSerialPort Is Nothing Then init()
        If Not mSerialPort.IsOpen Then mSerialPort.Open()
        _halt = False
        _readThread = New Threading.Thread(AddressOf readLoop) With {.IsBackground = True, .Name = "ComAdapter " & portName}
        _readThread.Start()
        Return HandleResult.mOKResult
    End Function

    Private Sub readLoop()
        ' One chunk may hold part of a frame or several frames, so the receiver must assemble
        ' frames itself.
        Dim _buffer(4095) As Byte
        Dim _count As Integer
        Do While Not _halt
            Try
                _count = mSerialPort.Read(_buffer, 0, _buffer.Length)
            Catch ex As TimeoutException
                Continue Do
            Catch ex As Exception
                ' Any other failure, such as the port closed by halt, ends the thread.
                Exit Do '端口已关闭
            End Try
            If _count > 0 AndAlso mReceiveDataCaller IsNot Nothing Then
                ' Reading 6 bytes gives _chunk(5), six elements, copied out so the receiver can
                ' keep the chunk while the buffer is reused.
                Dim _chunk(_count - 1) As Byte
                Array.Copy(_buffer, _chunk, _count)
                ' The receiver runs on the read thread, so it must lock any state it shares with
                ' other threads.
                mReceiveDataCaller(_chunk)
            End If
        Loop
    End Sub

    Public Overrides Sub sendData(pData As Byte())
        ' This needs init, for mSerialPort, and run, for an open port.
        mSerialPort.Write(pData, 0, pData.Length)
    End Sub

    Public Overrides Sub halt()
        _halt = True
        ' The join is skipped when halt is called from the read thread, which would otherwise wait
        ' on itself.
        If _readThread IsNot Nothing AndAlso _readThread IsNot Threading.Thread.CurrentThread Then _readThread.Join(1000)
        ' Closing makes a pending Read fail, so the loop leaves at the catch even if the join
        ' timed out.
        If mSerialPort IsNot Nothing AndAlso mSerialPort.IsOpen Then mSerialPort.Close()
    End Sub

    Public Overrides Sub Dispose()
        halt()
        If mSerialPort IsNot Nothing Then mSerialPort.Dispose()
        ' Clearing the field makes disConnected true and makes a later run call init again.
        mSerialPort = Nothing
    End Sub
End Class
