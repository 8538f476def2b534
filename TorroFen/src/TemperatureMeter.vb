''' <summary>
''' Holds a temperature sensor's install height and value. Each property reads and writes a public
''' field, so setting either the property or its field changes what both return.
''' </summary>
Public Class TemperatureMeter
    Public _InstallHeight As Double
    Property mInstallHeight As Double
        Get
            Return _InstallHeight
        End Get
        Set(value As Double)
            _InstallHeight = value
        End Set
    End Property
    Public mInstallMI As Double

    Public _Value As Double
    Property mValue As Double
    Get
        Return _Value
    End Get
    Set(value As Double)
        _Value = value
    End Set
    End Property
    Public mLaterValue As Double

End Class
