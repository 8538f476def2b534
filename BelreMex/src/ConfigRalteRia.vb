''' <summary>
''' 一条生产线: its serial line, its meter and the items read from it. The JSON file keys each line
''' by lineCode. mRWLock guards mDataConfig across the polling, Modbus and database threads and is not
''' serialized.
''' </summary>
Public Class ConfigRalteRia
    Implements ISerialPortClientConfig
    Public Property lineCode As String
    Public Property mName As String Implements IComBaseConfig.mName
    Public Property mGID As Guid = Guid.NewGuid Implements IComBaseConfig.mGID
    Public Property mDisable As Boolean Implements IComBaseConfig.mDisable
    Public Property mCommPort As String Implements ISerialPortClientConfig.mCommPort
    Public Property baudRate As Integer Implements ISerialPortClientConfig.baudRate
    Public Property parity As Parity Implements ISerialPortClientConfig.parity
    Public Property dataBits As Integer Implements ISerialPortClientConfig.dataBits
    Public Property stopBits As StopBits Implements ISerialPortClientConfig.stopBits
    Public Property flowCtrl As Handshake Implements ISerialPortClientConfig.flowCtrl
    Public Property mDeviceAddress As String Implements ISerialPortClientConfig.mDeviceAddress
    Public Property mProtocolType As Integer
    Public Property mRetry As UShort Implements ISerialPortClientConfig.mRetry
    Public Property mIntervalMSecond As UInt32 Implements ISerialPortClientConfig.mIntervalMSecond
    Public Property mDelayMSecond As UInt32
    ''' <summary>
    ''' 数据表名, one f&lt;dataAddress&gt; column for each item.
    ''' </summary>
    Public Property mTableName As String
    Public Property mDataConfig As New List(Of ConfigRalteRiaCommItem)
    <JsonIgnore>
    Public mRWLock As New ReaderWriterLockSlim
End Class
