' Builds one request frame for the JSW serial protocol and keeps it both as text and as ASCII
' bytes. pack wraps the command key and argument string as STX, key, arguments, ETX, CR. parse
' does the reverse for a received text frame and takes the key from the second character. A reply
' counts as the answer to this request when compareAnswer finds that its command key equals this
' key, and the caller then stores it in mResponse.
Imports Lorvinix.ShareModule
Imports Lorvinix.ProtocolParse
Imports BelreMex

''' <summary>
''' 请求查询命令组包
''' </summary>
''' <remarks></remarks>
Public Class PacketJSWRequest
    Inherits PacketProtocolBase
    Implements IPacketStringRequest

    ''' <summary>
    ''' 命令相关参数。约定：根据配置文件获得命令参数；写数据是，根据配置的数据地址，将对应的样本数据作为写命令参数。
    ''' </summary>
    ''' <remarks></remarks>
    Public Property mCommandArgs As String Implements IPacketStringRequest.mCommandArgs

    Public Overrides Function parse(pFrame As String) As HandleResult
        If String.IsNullOrEmpty(pFrame) Then
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "命令信息为空")
        End If
        Try
            ' The key follows the start byte, at index 1. A frame shorter than two characters
            ' throws here, and the catch returns that as an exception result.
            mCommandKey = pFrame.Substring(1, 1)
            mBuffer = System.Text.Encoding.ASCII.GetBytes(pFrame)
            Return HandleResult.mOKResult
        Catch ex As Exception
            Return HandleResult.createNotOKResult(EMHandleResult.handleFail, ex.Message)
        End Try
    End Function

    Public Overrides Function toHexString() As String
        Return WSBinaryAccess.binary2HexString(mBuffer)
    End Function

    ''' <summary>
    ''' Matches on the command key alone, and pData must be a PacketJSWResponse or the cast throws.
    ''' </summary>
    Public Function compareAnswer(pData As IPacketStringResponse, Optional pStrictMode As Boolean = False) As HandleResult Implements IPacketStringRequest.compareAnswer
        If CType(pData, PacketJSWResponse).mCommandKey = mCommandKey Then
            Return HandleResult.mOKResult
        Else
            Return HandleResult.mFailResult
        End If
    End Function

    Public Property mResponse As IPacketStringResponse Implements IPacketStringRequest.mResponse

    ''' <summary>
    ''' Compares the byte buffers element by element, so both packets must have been packed or
    ''' parsed first.
    ''' </summary>
    Public Overloads Function isEqual(pData As PacketJSWRequest) As Boolean
        If mBuffer.Length <> pData.mBuffer.Length Then
            Return False
        End If
        For i As Integer = 0 To mBuffer.Length - 1
            If mBuffer(i) <> pData.mBuffer(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return toHexString()
    End Function


    ''' <summary>
    ''' Example: key "r" and arguments "66,0" give the characters 2, "R", "66,0", 3, 13. Both parts
    ''' are upper-cased and no checksum is added.
    ''' </summary>
    Private Sub createRequestStringNoCRC()
        Dim aBuilder As New System.Text.StringBuilder
        aBuilder.Append(ChrW(ProtocolJSW.STX)) '结构：<STX>1Byte+<COMMAND>1Bytes
        aBuilder.Append(mCommandKey.ToUpper())
        aBuilder.Append(mCommandArgs.ToUpper())
        aBuilder.Append(ChrW(ProtocolJSW.ETX)).Append(ChrW(ProtocolJSW.CR))
        mBufferString = aBuilder.ToString
    End Sub

    Private Sub createRequestBytes()
        createRequestStringNoCRC()
        mBuffer = System.Text.Encoding.ASCII.GetBytes(mBufferString)
    End Sub


    Public Overrides Function pack() As HandleResult
        createRequestBytes()
        Return HandleResult.mOKResult
    End Function

    Public Sub New()

    End Sub

    Public Sub New(pCommand As String, pCommandArgs As String)
        mCommandKey = pCommand
        mCommandArgs = pCommandArgs
    End Sub

    ''' <summary>
    ''' Builds a read request with key "R" and packs it at once, so mBuffer is ready before any
    ''' send.
    ''' </summary>
    Public Sub New(pCommandArgs As String, pConfig As IComBaseConfig)
        mCommandKey = "R"
        mCommandArgs = pCommandArgs
        pack()
        mCommConfig = pConfig
    End Sub

End Class
