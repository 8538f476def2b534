' Holds the serial-port settings and gauge list for one device address, and exposes them through
' ISerialPortClientConfig. The interface's mDeviceAddress and mCommPort map onto fCIUAddress and
' commPort. mRetry, mIntervalMSecond, mGID, mDisable and mName throw NotImplementedException on
' every get and set. Clone copies the settings and gives the copy its own list holding the same
' Config_Gauge objects.
Imports Lorvinix.ProtocolParse
<Serializable()>
Public Class Config_CIU
    Implements ICloneable
    Implements Lorvinix.ProtocolParse.ISerialPortClientConfig

    Public Property commPort As String
    Public Property baudRate As Integer Implements ISerialPortClientConfig.baudRate
    Public Property parity As IO.Ports.Parity Implements ISerialPortClientConfig.parity
    Public Property dataBits As Integer Implements ISerialPortClientConfig.dataBits
    Public Property stopBits As System.IO.Ports.StopBits Implements ISerialPortClientConfig.stopBits
    Public Property flowCtrl As System.IO.Ports.Handshake Implements ISerialPortClientConfig.flowCtrl
    Public Property mDelayMSecond As UInt32
    Public Property mProtocolType As Integer
    Public Property mRemark As String
    Property fCIUAddress As Integer

    ''' <summary>
    ''' The initializer runs before either constructor body, so a new instance starts with an empty
    ''' list and never with Nothing.
    ''' </summary>
    Property mGaugeList As List(Of Config_Gauge) = New List(Of Config_Gauge)

    Public Sub New()
        mDelayMSecond = 3000
    End Sub
    ''' <summary>
    ''' This constructor does not call the parameterless one, so mDelayMSecond stays 0 rather than
    ''' 3000. With True, 50 gauges get addresses 1 through 50; with False, the list stays empty.
    ''' </summary>
    Public Sub New(pCreateDefaultGauge As Boolean)
        If pCreateDefaultGauge Then
            mGaugeList = New List(Of Config_Gauge)
            For i = 1 To 50
                mGaugeList.Add(New Config_Gauge(i))
            Next
        End If

    End Sub
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim pNewObj = New Config_CIU With {
            .commPort = Me.commPort,
            .baudRate = Me.baudRate,
            .parity = Me.parity,
            .dataBits = Me.dataBits,
            .stopBits = Me.stopBits,
            .flowCtrl = Me.flowCtrl,
            .mDelayMSecond = Me.mDelayMSecond,
            .mProtocolType = Me.mProtocolType,
            .mRemark = Me.mRemark,
            .fCIUAddress = Me.fCIUAddress
        }

        ' A Nothing source list and an empty one both give the copy a new empty list. Otherwise
        ' the list object is new but the gauges in it are shared, so editing a gauge through the
        ' clone also changes the original.
        If Me.mGaugeList IsNot Nothing AndAlso Me.mGaugeList.Count > 0 Then
            pNewObj.mGaugeList = New List(Of Config_Gauge)(Me.mGaugeList)
        Else
            pNewObj.mGaugeList = New List(Of Config_Gauge)
        End If
        Return pNewObj
    End Function

    Public Property mDeviceAddress As String Implements ISerialPortClientConfig.mDeviceAddress
        Get
            Return fCIUAddress.ToString()
        End Get
        Set(value As String)
            ' Convert.ToInt32 throws FormatException for non-numeric text such as "A1" and turns
            ' Nothing into 0. For example, "12" stores 12 and reads back as "12".
            fCIUAddress = Convert.ToInt32(value)
        End Set
    End Property

    Public Property mCommPort As String Implements ISerialPortClientConfig.mCommPort
        Get
            Return commPort
        End Get
        Set(value As String)
            commPort = value
        End Set
    End Property

    Public Property mRetry As UShort Implements ISerialPortClientConfig.mRetry
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As UShort)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property mIntervalMSecond As UInt32 Implements ISerialPortClientConfig.mIntervalMSecond
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As UInt32)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property mGID As Guid Implements ISerialPortClientConfig.mGID
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Guid)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property mDisable As Boolean Implements ISerialPortClientConfig.mDisable
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property mName As String Implements ISerialPortClientConfig.mName
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
End Class
