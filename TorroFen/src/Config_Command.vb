''' <summary>
''' Describes one command kept for a gauge, with its polling interval, its save and parse flags, and
''' its last value with update time.
''' </summary>
<Serializable()>
Public Class Config_Command
    Property mCommand As String
    Property mPeriodInterval As Integer
    Property mNeedSave As Boolean
    Property mNeedParse As Boolean
    Property mRemark As String
    Property mUpdateTime As DateTime
    Property mValue As String
    Property mGaugeAddress As Integer

    ''' <summary>
    ''' This property is left out of XML, so after loading mGaugeConfig is Nothing and only
    ''' mGaugeAddress ties the command to its gauge.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Property mGaugeConfig As Config_Gauge

    Public Sub New()
    End Sub
    Public Sub New(pGaugeConfig As Config_Gauge)
        mGaugeConfig = pGaugeConfig
        ' A Nothing gauge leaves mGaugeAddress at 0.
        If pGaugeConfig IsNot Nothing Then
            mGaugeAddress = pGaugeConfig.mAddress
        End If
    End Sub

End Class
