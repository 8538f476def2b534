Imports System.IO.Ports
Imports System.Net.Sockets
Imports Lorvinix.ShareModule
Imports Lorvinix.ProtocolParse
Imports BelreMex


''' <summary>
''' 包装二进制stream 对象
''' </summary>
''' <remarks></remarks>
Public Class ModbusBinaryWriter
    Implements IDisposable
    ''' <summary>
    ''' Closing this BinaryWriter also closes the stream given to the constructor, so the caller
    ''' must not use that stream after Dispose.
    ''' </summary>
    Private _writer As System.IO.BinaryWriter
    Private _Lock As New Object
    Sub New(pStream As System.IO.Stream)
        ' The encoding only affects string and char writes; Write(Byte()) copies the bytes to the
        ' stream unchanged.
        _writer = New System.IO.BinaryWriter(pStream, Text.Encoding.Default)
    End Sub
    ''' <summary>
    ''' 写入流方法
    ''' </summary>
    ''' <param name="pBytes"></param>
    ''' <remarks></remarks>
    Public Sub Write(pBytes As Byte())
        ' The lock keeps byte arrays from concurrent callers from interleaving in the stream.
        SyncLock _Lock
            _writer.Write(pBytes)
        End SyncLock
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated Dispose calls do nothing after the first.
        If Not Me.disposedValue Then
            If Not _writer Is Nothing Then
                _writer.Close()
            End If
            _writer = Nothing
        End If
        Me.disposedValue = True
    End Sub


    ' 添加此代码以正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 不要更改此代码。请将清理代码放入上面的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

Public Class ModbusBinaryConverter

#Region " 对象byte " 


    ''' <summary>
    ''' 得到 boolean 的byte数组
    ''' </summary>
    ''' <param name="pBoolean"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pBoolean As Boolean) As Byte()
        ' BitConverter gives a single byte for a Boolean: 1 for True, 0 for False.
        Return BitConverter.GetBytes(pBoolean)
    End Function

    ''' <summary>
    ''' 得到 byte的byte数组
    ''' </summary>
    ''' <param name="pByte"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pByte As Byte) As Byte()
        Return New Byte() {pByte}
    End Function
    ''' <summary>
    ''' 得到 word的byte数组
    ''' </summary>
    ''' <param name="pInt16"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pInt16 As Int16) As Byte()
        Return BitConverter.GetBytes(pInt16)
    End Function
    ''' <summary>
    ''' 得到Uword的byte数组
    ''' </summary>
    ''' <param name="pUInt16"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pUInt16 As UInt16) As Byte()
        Return BitConverter.GetBytes(pUInt16)
    End Function
    ''' <summary>
    ''' 得到 float单精度的byte数组
    ''' </summary>
    ''' <param name="pSingle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pSingle As Single) As Byte()
        Return BitConverter.GetBytes(pSingle)
    End Function

    Public Shared Function GetUInts(pSingle As Single) As UInt16()
        ' Splits the 4 bytes in machine byte order into two 16-bit words, low bytes first. On a
        ' little-endian machine, 1.0 becomes bytes 00 00 80 3F, which gives the words {&H0000,
        ' &H3F80}.
        Return New List(Of UInt16)(bytesConvertToUint16(BitConverter.GetBytes(pSingle))).ToArray
    End Function
    ''' <summary>
    ''' 得到双精度
    ''' </summary>
    ''' <param name="pDouble"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pDouble As Double) As Byte()
        Return BitConverter.GetBytes(pDouble)
    End Function
    Public Shared Function GetUInts(pDouble As Double) As UInt16()
        ' A Double gives 8 bytes, so the result is four words with the lowest-order word first.
        Return New List(Of UInt16)(bytesConvertToUint16(BitConverter.GetBytes(pDouble))).ToArray
    End Function

    ''' <summary>
    ''' 得到 Int32的byte
    ''' </summary>
    ''' <param name="pInt32"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pInt32 As Int32) As Byte()
        Return BitConverter.GetBytes(pInt32)
    End Function

    Public Shared Function GetUInts(pInt32 As Int32) As UInt16()
        Return New List(Of UInt16)(bytesConvertToUint16(BitConverter.GetBytes(pInt32))).ToArray
    End Function
    ''' <summary>
    ''' 得到uInt32的byte
    ''' </summary>
    ''' <param name="pUInt32"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pUInt32 As UInt32) As Byte()
        Return BitConverter.GetBytes(pUInt32)
    End Function
    Public Shared Function GetUInts(pUInt32 As UInt32) As UInt16()
        Return New List(Of UInt16)(bytesConvertToUint16(BitConverter.GetBytes(pUInt32))).ToArray
    End Function

    ''' <summary>
    ''' 得到long bytes
    ''' </summary>
    ''' <param name="pInt64"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pInt64 As Int64) As Byte()
        Return BitConverter.GetBytes(pInt64)
    End Function


    ''' <summary>
    ''' 得到ulong bytes
    ''' </summary>
    ''' <param name="pUInt64"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getBytes(pUInt64 As UInt64) As Byte()
        Return BitConverter.GetBytes(pUInt64)
    End Function


#End Region

#Region " bytes to obj "


#End Region

#Region "  big endian  "
    ''' <summary>
    ''' 得到Word: the high byte at pStart, the low byte after it.
    ''' </summary>
    ''' <param name="pByte"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ToInt16(pByte As Byte(), pStart As Int32) As Int16
        Return BitConverter.ToInt16({pByte(pStart + 1), pByte(pStart)}, 0)
    End Function
    ''' <summary>
    ''' 将uint16
    ''' </summary>
    ''' <param name="pBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Iterator Function bytesConvertToUint16(pBytes As Byte()) As IEnumerable(Of UInt16)
        ' Every caller passes 4 or 8 bytes, so the count is always even. An odd length would make
        ' the last ToUInt16 throw, because no second byte is left.
        For Index As Int32 = 0 To pBytes.Count - 1 Step 2
            Yield (BitConverter.ToUInt16(pBytes, Index))
        Next
    End Function
#End Region
End Class
