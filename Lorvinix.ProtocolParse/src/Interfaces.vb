''' <summary>
''' A packet written to or read from a communication link.
''' </summary>
Public Interface IPacket
    Inherits IDisposable
    Property mBuffer As Byte()
    Property mCommandKey As Object
    Property mImportant As Boolean
    Property mCommConfig As IComBaseConfig
    Property mTryCounter As Integer
    Property mIsProxyCommand As Boolean
    Property mIOTime As DateTime
    Function pack() As HandleResult
    Function parse(pFrame As Byte()) As HandleResult
    Function toHexString() As String
End Interface

Public Interface IPacketString
    Inherits IPacket
    Property mBufferString As String
    Overloads Function parse(pFrame As String) As HandleResult
End Interface

Public Interface IPacketStringRequest
    Inherits IPacketString
    Property mCommandArgs As String
    Property mResponse As IPacketStringResponse
    Function compareAnswer(pData As IPacketStringResponse, Optional pStrictMode As Boolean = False) As HandleResult
End Interface

Public Interface IPacketStringResponse
    Inherits IPacketString
    Property mResultValue As String
    Property mRequest As IPacketStringRequest
End Interface

''' <summary>
''' What every link's configuration carries: its identity and whether it is in use.
''' </summary>
Public Interface IComBaseConfig
    Property mGID As Guid
    Property mName As String
    Property mDisable As Boolean
End Interface

''' <summary>
''' A serial line's settings, as ComAdapterBase opens the port with them.
''' </summary>
Public Interface ISerialPortClientConfig
    Inherits IComBaseConfig
    Property mDeviceAddress As String
    Property mCommPort As String
    Property mRetry As UShort
    Property mIntervalMSecond As UInt32
    Property baudRate As Integer
    Property parity As IO.Ports.Parity
    Property dataBits As Integer
    Property stopBits As IO.Ports.StopBits
    Property flowCtrl As IO.Ports.Handshake
End Interface
