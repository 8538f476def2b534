Public Class BinaryHelper

    ''' <summary>
    ''' True when both arrays have the same length and the same bytes, element by element.
    ''' </summary>
    Public Shared Function isEqual(ByVal bin1 As Byte(), ByVal bin2 As Byte()) As Boolean
        If bin1.Length <> bin2.Length Then Return False
        For i As Integer = 0 To bin1.Length - 1
            If bin1(i) <> bin2(i) Then Return False
        Next
        Return True
    End Function

    Public Overloads Shared Function Equals(ByVal bin1 As Byte(), ByVal bin2 As Byte()) As Boolean
        Return isEqual(bin1, bin2)
    End Function
End Class
