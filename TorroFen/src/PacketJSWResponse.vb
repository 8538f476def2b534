' Parses a reply frame into decimal values. The byte overload decodes ASCII, keeps the raw bytes
' for toHexString and delegates to the string overload. That overload takes the text between the
' TOR_D and ETX characters, splits it on commas and converts each field, reporting failures as
' handleFail.
Imports System.Text
Imports Lorvinix.ProtocolParse

Public Class PacketJSWResponse
    Inherits PacketProtocolBase
    Implements IPacketStringResponse

    Public Property mResultValue As String Implements IPacketStringResponse.mResultValue

    Public Property mRequest As IPacketStringRequest Implements IPacketStringResponse.mRequest

    ''' <summary>
    ''' The reply's values in the order of the request's items.
    ''' </summary>
    Public mValues As List(Of Decimal)

    Public Sub New(ByVal pConfig As IComBaseConfig)
        mCommConfig = pConfig
        mCommandKey = "R"
        mValues = New List(Of Decimal)
    End Sub

    Public Overrides Function parse(ByVal pFrame As String) As Lorvinix.ShareModule.HandleResult
        If String.IsNullOrEmpty(pFrame) Then
            Return Lorvinix.ShareModule.HandleResult.createNotOKResult(Lorvinix.ShareModule.EMHandleResult.handleFail, "接收命令为空")
        End If

        Try

            ' Takes the text after the first TOR_D up to ETX or the end, so "<TOR_D>1.5,2<ETX>"
            ' yields "1.5,2". With no TOR_D the text is empty, its single empty field fails
            ' conversion, and the result is handleFail.
            mResultValue = String.Concat(pFrame.SkipWhile(Function(p) p <> Chr(ProtocolJSW.TOR_D)).Skip(1).TakeWhile(Function(p) p <> Chr(ProtocolJSW.ETX)))

            ' mValues is never cleared here, so parsing again on one instance appends after
            ' earlier values.
            Dim lValues As String() = mResultValue.Split(","c)
            For Each Value As String In lValues
                ' A non-decimal field throws and becomes handleFail; fields converted before it
                ' remain in mValues.
                mValues.Add(Convert.ToDecimal(Value))
            Next

            Return Lorvinix.ShareModule.HandleResult.mOKResult
        Catch ex As Exception
            Return Lorvinix.ShareModule.HandleResult.createNotOKResult(Lorvinix.ShareModule.EMHandleResult.handleFail, ex.Message)
        End Try
    End Function

    Public Overrides Function pack() As Lorvinix.ShareModule.HandleResult
        Throw New NotImplementedException()
    End Function

    Public Overrides Function parse(ByVal pFrame() As Byte) As Lorvinix.ShareModule.HandleResult
        ' Keeping the bytes lets toHexString show this frame. The string-only parse leaves mBuffer
        ' as it was.
        mBuffer = pFrame
        mBufferString = Encoding.ASCII.GetString(mBuffer)
        Return Me.parse(mBufferString)
    End Function

    Public Overrides Function toHexString() As String
        Return WSBinaryAccess.binary2HexString(mBuffer)
    End Function
End Class
