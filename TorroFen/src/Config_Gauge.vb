''' <summary>
''' A gauge identified by its address that owns its command list; ToString shows only the address,
''' so 7 displays as "7".
''' </summary>
<Serializable()>
Public Class Config_Gauge
    Property mAddress As Integer
    Property mCommandList As List(Of Config_Command) = New List(Of Config_Command)

    Public Sub New()
    End Sub
    Public Sub New(pAddress As Integer)
        Me.New()
        Me.mAddress = pAddress
    End Sub

    Public Overrides Function ToString() As String
        Return mAddress.ToString()
    End Function
End Class
