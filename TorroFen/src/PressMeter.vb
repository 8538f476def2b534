''' <summary>
''' Holds one pressure reading and its status text; the index passed in is kept only privately.
''' </summary>
Public Class PressMeter
    Property mPressValue As Double
    Property mStatus As String
    Dim _PressIndex As Integer

    Public Sub New(pIndex As Integer)
        _PressIndex = pIndex
    End Sub
End Class
