' Decodes big-endian integers and floats from a stream by reading raw bytes through a BinaryReader
' and reordering them before BitConverter turns them into values. The floating-point reads come in
' two layouts: a plain full byte reversal, and one that also swaps the 16-bit words. Every read
' takes the same lock, so callers on different threads each get whole values rather than
' interleaved bytes. The reordering assumes a little-endian host, because BitConverter decodes in
' host byte order. Dispose closes the reader once.
Imports System.IO

Public Class ModbusBinaryReader
  Implements IDisposable
  Private _reader As BinaryReader

  ''' <summary>
  ''' Shared by every read so that a multi-byte read and its reordering happen as one step.
  ''' </summary>
  Private _Lock As New Object
  Public Function ReadByte() As Byte
    SyncLock _Lock
      Return _reader.ReadByte
    End SyncLock
  End Function
  Public Function ReadBytes(ByVal pCount As Integer) As Byte()
    SyncLock _Lock
      Return _reader.ReadBytes(pCount)
    End SyncLock
  End Function
  Public Function ReadInt16() As Int16
    SyncLock _Lock
      ' Reversing turns the big-endian bytes into host order. If the stream ends early, ReadBytes
      ' returns fewer bytes and the conversion throws.
      Dim d = _reader.ReadBytes(2)
      Array.Reverse(d)
      Return BitConverter.ToInt16(d, 0)
    End SyncLock
  End Function

  Public Function ReadUInt16() As UInt16
    SyncLock _Lock
      Dim d = _reader.ReadBytes(2)
      Array.Reverse(d)
      Return BitConverter.ToUInt16(d, 0)
    End SyncLock
  End Function


  Public Function ReadInt32() As Int32
    SyncLock _Lock
      Dim d = _reader.ReadBytes(4)
      Array.Reverse(d)
      Return BitConverter.ToInt32(d, 0)
    End SyncLock
  End Function

  Public Function ReadUInt32() As UInt32
    SyncLock _Lock
      Dim d = _reader.ReadBytes(4)
      Array.Reverse(d)
      Return BitConverter.ToUInt32(d, 0)
    End SyncLock
  End Function

  Public Function ReadSingle() As Single
    SyncLock _Lock
      Dim d = _reader.ReadBytes(4)
      Array.Reverse(d)
      ' Wire bytes A,B,C,D become D,C,B,A and then B,A,D,C, so the first 16-bit word on the wire
      ' ends up as the low word of the float, with each word read big-endian.
      Dim e(3) As Byte
      Array.ConstrainedCopy(d, 0, e, 2, 2)

      Array.ConstrainedCopy(d, 2, e, 0, 2)

      Return BitConverter.ToSingle(e, 0)
    End SyncLock
  End Function
  Public Function ReadSwappedSingle() As Single
    SyncLock _Lock
      ' A full reversal alone gives the plain big-endian float, with the first word high.
      Dim d = _reader.ReadBytes(4)
      Array.Reverse(d)

      Return BitConverter.ToSingle(d, 0)
    End SyncLock
  End Function

  Public Function ReadDouble() As Double
    SyncLock _Lock
      Dim d = _reader.ReadBytes(8)
      Array.Reverse(d)
      ' Wire bytes b0..b7 become b1,b0,b3,b2,b5,b4,b7,b6, so the four 16-bit words are taken
      ' lowest first, each word read big-endian.
      Dim e(7) As Byte
      Array.ConstrainedCopy(d, 0, e, 6, 2)

      Array.ConstrainedCopy(d, 2, e, 4, 2)
      Array.ConstrainedCopy(d, 4, e, 2, 2)

      Array.ConstrainedCopy(d, 6, e, 0, 2)

      Return BitConverter.ToDouble(e, 0)
    End SyncLock
  End Function
  Public Function ReadSwappedDouble() As Double
    SyncLock _Lock
      Dim d = _reader.ReadBytes(8)

      Array.Reverse(d)
      Return BitConverter.ToDouble(d, 0)
    End SyncLock
  End Function
  Public Sub New(ByVal pStream As Stream)
    _reader = New BinaryReader(pStream, System.Text.Encoding.Default)

  End Sub
  Public Sub New(ByVal pBytes() As Byte)
    Me.New(New IO.MemoryStream(pBytes))
  End Sub

#Region "实现IDisposable接口，用于释放资源"


  Private disposedValue As Boolean = False ' 检测多余的调用

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' The flag makes a second Dispose a no-op, so the reader is closed only once.
    If Me.disposedValue = False Then
      If _reader IsNot Nothing Then
        _reader.Close()
      End If
      _reader = Nothing
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
