''' <summary>
''' Holds one density reading: level height, density, their status values, the measurement time and
''' a reference density.
''' </summary>
Public Class DensityMeter
    Property mMeterHeight As Double     '液位高度
    Property mDensityValue As Double    '密度
    Public mDensityValueStatus As Char
    Public mMeterHeightStatus1 As Byte
    Public mMeterHeightStatus2 As Byte
    Public mMeasureTime As DateTime
    Property mRefDensity As Double
End Class
