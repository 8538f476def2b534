' Static helpers that convert between byte arrays, uppercase hex text and ASCII text, plus a
' byte-by-byte equality check. binary2HexString writes two hex digits per byte, and
' hexString2Binary reverses that. The ASCII variants are built by chaining through those two.
Imports System.Text

Public Class WSBinaryAccess
    Public Shared Function isEqual(ByVal bin1 As Byte(), ByVal bin2 As Byte()) As Boolean
        '校验字节的byte是否相同

        If bin1.Length <> bin2.Length Then
            ' The length check runs before any indexing, so arrays of different lengths return
            ' False at once; passing Nothing for either array throws NullReferenceException.
            Return False
        End If

        For i As Integer = 0 To bin1.Length - 1
            If bin1(i) <> bin2(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' byte转化成16进制,显示给用户看
    ''' </summary>
    ''' <param name="bin">需要转化的内容</param>
    ''' <returns>string.必然是2的倍数</returns>
    ''' <remarks></remarks>
    Public Shared Function binary2HexString(ByVal bin() As Byte) As String

        Dim hexStr As StringBuilder = New StringBuilder()

        Dim interStr As String
        For Each b As Byte In bin
            ' X2 pads to two uppercase digits, e.g. 10 becomes "0A" and 255 becomes "FF", so the
            ' result is always twice the array length; an empty array gives "".
            interStr = String.Format("{0:X2}", b)
            hexStr.Append(interStr)
        Next

        Return hexStr.ToString()
    End Function


    ''' <summary>
    ''' 因为java的socket传输有时候传入字符串型的格式,需要转化为byte 型
    ''' </summary>
    ''' <param name="strFrame"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function hexString2Binary(ByVal strFrame As String) As Byte()
        ' An odd length throws here; an even-length string with a non-hex pair instead makes
        ' Byte.Parse throw FormatException, while lowercase digits parse normally.
        If strFrame.Length Mod 2 <> 0 Then
            Throw New System.InvalidCastException("错误的16进制格式")
        End If

        ' Sets the upper bound to half the length minus one, e.g. "0A1B" (length 4) gives bound 1,
        ' so two bytes; "" gives bound -1, an empty array.
        Dim binDatas(CInt(strFrame.Length / 2 - 1)) As Byte
        Dim i As Integer = 0
        Dim j As Integer = 0
        While i < strFrame.Length
            binDatas(j) = Byte.Parse(strFrame.Substring(i, 2), Globalization.NumberStyles.HexNumber)
            i += 2
            j += 1
        End While

        Return binDatas
    End Function

    Public Shared Function hexString2ASCString(ByVal hexStr As String) As String
        Dim bin As Byte() = hexString2Binary(hexStr)
        ' ASCII decoding turns any byte above 0x7F into '?', so non-ASCII data does not survive
        ' the round trip.
        Return System.Text.Encoding.ASCII.GetString(bin)
    End Function

    Public Shared Function ascString2HexString(ByVal str As String) As String
        ' Characters outside ASCII are encoded as the byte for '?' (hex 3F) before conversion to
        ' hex.
        Dim hexStr As String = binary2HexString(System.Text.Encoding.ASCII.GetBytes(str))
        Return hexStr
    End Function
End Class
