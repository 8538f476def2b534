Imports Newtonsoft.Json
''' <summary>
''' OptIn means Json.NET writes only members marked JsonProperty. mValue and mShowing never reach
''' JSON, while mTestValue does.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
<Serializable()>
Public Class ConfigRalteRiaCommItem
    Private _controlType As String
    ''' <summary>
    ''' The hex text is stored as given. No setter checks it, so bad text fails only later, when
    ''' dataAddressValue parses it.
    ''' </summary>
    Private _dataAddress As String
    Private _mUnit As String
    Private _mTitle As String
    ''' <summary>
    ''' Kept apart from _mTitle. Nothing in this class falls back from one title to the other when
    ''' one is empty.
    ''' </summary>
    Private _mTitle_CN As String
    ''' <summary>
    ''' An item whose JSON lacks mShowIndex gets 0, so several such items can share the same index.
    ''' </summary>
    Private _mShowIndex As Int32
    Public mValue As Decimal?

    ''' <summary>
    ''' Unlike mValue, this public field is read from and written to JSON. Under default settings,
    ''' Nothing is written as null.
    ''' </summary>
    <JsonProperty()>
    Public mTestValue As Decimal?


    ''' <summary>
    ''' Stored apart from dataAddress. Nothing here derives one from the other or keeps them
    ''' matching.
    ''' </summary>
    Private _mModbusAddress As Int32

    ''' <summary>
    ''' An item without mDataType in its JSON keeps the enum's zero value.
    ''' </summary>
    Private _mDataType As EMModubsDataType

    Private _mPrecision As Double
    ''' <summary>
    ''' Nothing in this class keeps mMin at or below mMax, or applies either bound to mValue or
    ''' mTestValue.
    ''' </summary>
    Private _mMax As Double?

    Private _mMin As Double?

    ''' <summary>
    ''' Nullable, so an item whose JSON omits mDefaultView stays Nothing rather than False.
    ''' </summary>
    Private _mDefaultView As Boolean?

    ''' <summary>
    ''' Json.NET calls this constructor, so a JSON item without controlType keeps "4".
    ''' </summary>
    Public Sub New()
        ' Assigned through the property, so it runs the same setter that deserialization uses.
        ' Under default settings, an explicit null in the JSON still replaces the "4".
        controlType = "4"
    End Sub

    <JsonProperty()>
    Public Property controlType As String
        Get
            Return _controlType
        End Get
        Set(value As String)
            _controlType = value
        End Set
    End Property
    <JsonProperty()>
    Public Property dataAddress As String
        Get
            Return _dataAddress
        End Get
        Set(value As String)
            _dataAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Parses dataAddress as hex on every read, for example "1A" gives 26. Values above 7FFFFFFF
    ''' wrap to negative, so "FFFFFFFF" gives -1. Text that is not hex throws.
    ''' </summary>
    Public ReadOnly Property dataAddressValue As Int32
        Get
            Return Convert.ToInt32(dataAddress, 16)
        End Get
    End Property
    <JsonProperty()>
    Public Property mUnit As String
        Get
            Return _mUnit
        End Get
        Set(value As String)
            _mUnit = value
        End Set
    End Property

    <JsonProperty()>
    Public Property mTitle As String
        Get
            Return _mTitle
        End Get
        Set(value As String)
            _mTitle = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mTitle_CN As String
        Get
            Return _mTitle_CN
        End Get
        Set(value As String)
            _mTitle_CN = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mShowIndex As Int32
        Get
            Return _mShowIndex
        End Get
        Set(value As Int32)
            _mShowIndex = value
        End Set
    End Property


    <JsonProperty()>
    Public Property mModbusAddress As Int32
        Get
            Return _mModbusAddress
        End Get
        Set(value As Int32)
            _mModbusAddress = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mDataType As EMModubsDataType
        Get
            Return _mDataType
        End Get
        Set(value As EMModubsDataType)
            _mDataType = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mPrecision As Double
        Get
            Return _mPrecision
        End Get
        Set(value As Double)
            _mPrecision = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mMax As Double?
        Get
            Return _mMax
        End Get
        Set(value As Double?)
            _mMax = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mMin As Double?
        Get
            Return _mMin
        End Get
        Set(value As Double?)
            _mMin = value
        End Set
    End Property
    <JsonProperty()>
    Public Property mDefaultView As Boolean?
        Get
            Return _mDefaultView
        End Get
        Set(value As Boolean?)
            _mDefaultView = value
        End Set
    End Property

    ''' <summary>
    ''' Not marked JsonProperty, so every item read from JSON starts with False here.
    ''' </summary>
    Public Property mShowing As Boolean

End Class
