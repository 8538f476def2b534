' Attaches a display name and an EnumGaugeValueType to a property or field, storing both exactly
' as given.
Imports BelreMex
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
Public Class GaugeDataAttribute
    Inherits Attribute
    Public mName As String
    Public mValueType As EnumGaugeValueType
    Public Sub New(pName As String, pValueType As EnumGaugeValueType)
        mName = pName
        mValueType = pValueType
    End Sub
End Class
