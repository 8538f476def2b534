' Holds one gauge's latest readings and state: level, water level, temperature, measured density,
' per-point temperatures, pressure, status characters and identity fields such as address, tank
' name and GUID. Selected readings are exposed as properties tagged with GaugeDataAttribute, each
' pairing a label with an EnumGaugeValueType member. The sixteen multi-point temperature
' properties and the pressure property read and write through to meter objects held in arrays. The
' constructor must therefore fill those arrays before any of those properties is touched.
Imports BelreMex

Public Class GaugeData
    ''' <summary>
    ''' Backs fLevel; because it is public, code can write it directly without going through the
    ''' property.
    ''' </summary>
    Public _Level As Single
    <GaugeDataAttribute("液位(mm)", BelreMex.EnumGaugeValueType.Level)>
    Public Property fLevel() As Single
        Get
            Return (_Level)
        End Get
        Set(ByVal value As Single)
            _Level = value
        End Set
    End Property
    Private _mGID As Guid
    Public Property mGID() As Guid
        Get
            Return (_mGID)
        End Get
        Set(ByVal value As Guid)
            _mGID = value
        End Set
    End Property
    ''' <summary>
    ''' Starts False, so a new gauge reads as not connected until mConnect is set.
    ''' </summary>
    Private _connect As Boolean = False
    Public Property mConnect() As Boolean
        Get
            Return (_connect)
        End Get
        Set(ByVal value As Boolean)
            _connect = value
        End Set
    End Property
    ''' <summary>
    ''' Declares ten elements, indices 0 to 9; the constructor fills every slot.
    ''' </summary>
    Public mDensityMeter(9) As DensityMeter
    ''' <summary>
    ''' These two meters are created inline at declaration, independently of the constructor loops.
    ''' </summary>
    Public mAvgTemperature As New TemperatureMeter
    Public mServoDensity As New DensityMeter
    ''' <summary>
    ''' The plain public fields below carry no attribute, so unlike the tagged properties they have
    ''' no label or value-type pairing.
    ''' </summary>
    Public fGaugeAddress As Integer
    Public fTankName As String
    Public fMasterGauge As Boolean
    Public fLocalTime As Date
    ''' <summary>
    ''' Starts as '-' until a status is assigned.
    ''' </summary>
    Public mGaugeStatusChar As Char = "-"  '仪表状态: S空闲, G监管 W置零中
    Public mLevelStatusChar As Char = "-"         '液位状态符;
    Public mDobberLevel As Single
    Public _WaterLevel As Single
    <GaugeDataAttribute("水位(mm)", BelreMex.EnumGaugeValueType.WaterLevel)>
    Public Property fWaterLevel() As Single
        Get
            Return (_WaterLevel)
        End Get
        Set(ByVal value As Single)
            _WaterLevel = value
        End Set
    End Property
    Public mWaterMeterStatusChar As Char = "-"   '水位状态符
    ''' <summary>
    ''' Unlike the other status characters, this one has no '-' default, so it starts as the null
    ''' character ChrW(0).
    ''' </summary>
    Public mWaterLevelStatusChar As Char
    Private _Temperature As Single
    <GaugeDataAttribute("温度(c)", BelreMex.EnumGaugeValueType.Temperature)>
    Public Property fTemperature() As Single
        Get
            Return (_Temperature)
        End Get
        Set(ByVal value As Single)
            _Temperature = value
        End Set
    End Property
    Public mTemStatusChar As Char = "-"  '温度状态符
    Public fGasAvgTem As Single
    Public fProductAvgTem As Single
    Public fAmbientTem As Single
    Public fCTSh As Single
    Public fShellTem As Single
    Public fVapourTemp As Single
    Public fVapourTempStatus As String
    Private _MeasureDensity As Single
    <GaugeDataAttribute("测量密度(kg/m3)", BelreMex.EnumGaugeValueType.MeasureDensity)>
    Public Property fMeasureDensity() As Single
        Get
            Return (_MeasureDensity)
        End Get
        Set(ByVal value As Single)
            _MeasureDensity = value
        End Set
    End Property
    Public fMeasureDensityStatus As String
    Public fSPUError As String
    Public fXPUError As String
    ''' <summary>
    ''' Declares sixteen elements, indices 0 to 15, one per multi-point temperature; the properties
    ''' below map them one to one.
    ''' </summary>
    Public mTemMeter(15) As TemperatureMeter
    ''' <summary>
    ''' Property names number the slots in hexadecimal (mTem0Value to mTemFValue), while labels and
    ''' enum members count from 1; for example, mTemAValue is slot 10 and carries
    ''' MultiPointTemperature11.
    ''' </summary>
    <GaugeDataAttribute("多点温度1(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature1)>
    Public Property mTem0Value() As Double
        Get
            ' Reads the meter's mValue on each access instead of caching it, so a value written
            ' straight into mTemMeter(0) shows here at once.
            Return mTemMeter(0).mValue
        End Get
        Set(value As Double)
            mTemMeter(0).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度2(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature2)>
    Public Property mTem1Value() As Double
        Get
            Return mTemMeter(1).mValue
        End Get
        Set(value As Double)
            mTemMeter(1).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度3(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature3)>
    Public Property mTem2Value() As Double
        Get
            Return mTemMeter(2).mValue
        End Get
        Set(value As Double)
            mTemMeter(2).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度4(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature4)>
    Public Property mTem3Value() As Double
        Get
            Return mTemMeter(3).mValue
        End Get
        Set(value As Double)
            mTemMeter(3).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度5(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature5)>
    Public Property mTem4Value() As Double
        Get
            Return mTemMeter(4).mValue
        End Get
        Set(value As Double)
            mTemMeter(4).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度6(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature6)>
    Public Property mTem5Value() As Double
        Get
            Return mTemMeter(5).mValue
        End Get
        Set(value As Double)
            mTemMeter(5).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度7(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature7)>
    Public Property mTem6Value() As Double
        Get
            Return mTemMeter(6).mValue
        End Get
        Set(value As Double)
            mTemMeter(6).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度8(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature8)>
    Public Property mTem7Value() As Double
        Get
            Return mTemMeter(7).mValue
        End Get
        Set(value As Double)
            mTemMeter(7).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度9(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature9)>
    Public Property mTem8Value() As Double
        Get
            Return mTemMeter(8).mValue
        End Get
        Set(value As Double)
            mTemMeter(8).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度10(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature10)>
    Public Property mTem9Value() As Double
        Get
            Return mTemMeter(9).mValue
        End Get
        Set(value As Double)
            mTemMeter(9).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度11(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature11)>
    Public Property mTemAValue() As Double
        Get
            Return mTemMeter(10).mValue
        End Get
        Set(value As Double)
            mTemMeter(10).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度12(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature12)>
    Public Property mTemBValue() As Double
        Get
            Return mTemMeter(11).mValue
        End Get
        Set(value As Double)
            mTemMeter(11).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度13(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature13)>
    Public Property mTemCValue() As Double
        Get
            Return mTemMeter(12).mValue
        End Get
        Set(value As Double)
            mTemMeter(12).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度14(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature14)>
    Public Property mTemDValue() As Double
        Get
            Return mTemMeter(13).mValue
        End Get
        Set(value As Double)
            mTemMeter(13).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度15(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature15)>
    Public Property mTemEValue() As Double
        Get
            Return mTemMeter(14).mValue
        End Get
        Set(value As Double)
            mTemMeter(14).mValue = value
        End Set
    End Property
    <GaugeDataAttribute("多点温度16(c)", BelreMex.EnumGaugeValueType.MultiPointTemperature16)>
    Public Property mTemFValue() As Double
        Get
            Return mTemMeter(15).mValue
        End Get
        Set(value As Double)
            mTemMeter(15).mValue = value
        End Set
    End Property

    ''' <summary>
    ''' Declares three elements, indices 0 to 2; only slot 0 is exposed as a tagged property,
    ''' mPress0Value.
    ''' </summary>
    Public mPressMeter(2) As PressMeter

    <GaugeDataAttribute("压力(kpa)", BelreMex.EnumGaugeValueType.Pressure1)>
    Public Property mPress0Value() As Double
        Get
            Return mPressMeter(0).mPressValue
        End Get
        Set(value As Double)
            mPressMeter(0).mPressValue = value
        End Set
    End Property

    ''' <summary>
    ''' The array declarations only size the arrays, leaving Nothing in each slot; without these
    ''' loops the temperature and pressure properties would throw NullReferenceException.
    ''' </summary>
    Public Sub New()
        Dim I As Integer
        For I = 0 To 9
            mDensityMeter(I) = New DensityMeter
        Next
        For I = 0 To 15
            mTemMeter(I) = New TemperatureMeter
        Next
        For I = 0 To 2
            ' Each PressMeter receives its own array index through its constructor.
            mPressMeter(I) = New PressMeter(I)
        Next
    End Sub

End Class
