' Base for protocol parsers, providing a shared helper that pulls the first number out of a reply
' string; only derived classes can construct it.
Imports Lorvinix.ProtocolParse

Public MustInherit Class ProtocolParseBase
    Protected _File As IO.FileInfo

    ''' <summary>
    ''' Collects the first unbroken run of characters from isDigitNumberChar's set and stops at the
    ''' next other character; for example, "L=+012.5mm" yields "+012.5" and returns 12.5.
    ''' </summary>
    Protected Shared Function parseNumerString(pMessage As String) As Double
        Dim lNumberMessage As String = String.Empty
        Dim lValFlag As Boolean = False
        For Each lC As Char In pMessage
            If isDigitNumberChar(lC) Then
                lNumberMessage &= lC.ToString
                lValFlag = True
            ElseIf lValFlag Then
                Exit For
            End If
        Next
        ' Looping matters because one Replace pass turns "---" into "--"; mixed signs below
        ' collapse to "-", so "--3..2" becomes "-3.2".
        Do While lNumberMessage.Contains("--")
            lNumberMessage = lNumberMessage.Replace("--", "-")
        Loop
        Do While lNumberMessage.Contains("++")
            lNumberMessage = lNumberMessage.Replace("++", "+")
        Loop
        Do While lNumberMessage.Contains("..")
            lNumberMessage = lNumberMessage.Replace("..", ".")
        Loop
        Do While lNumberMessage.Contains("-+")
            lNumberMessage = lNumberMessage.Replace("-+", "-")
        Loop
        Do While lNumberMessage.Contains("+-")
            lNumberMessage = lNumberMessage.Replace("+-", "-")
        Loop
        parseNumerString = Val(lNumberMessage)
    End Function

    Protected Shared Function isDigitNumberChar(pChar As Char) As Boolean
        isDigitNumberChar = pChar = "0" Or pChar = "1" Or pChar = "2" Or pChar = "3" Or pChar = "4" _
                                  Or pChar = "5" Or pChar = "6" Or pChar = "7" Or pChar = "8" Or pChar = "9" _
                                  Or pChar = "+" Or pChar = "-" Or pChar = "E" Or pChar = "."
    End Function

    Protected Sub New()
    End Sub
End Class
