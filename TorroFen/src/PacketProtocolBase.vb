Imports Lorvinix.ShareModule
Imports Lorvinix.ProtocolParse

''' <summary>
''' 通讯协议的数据包，包括请求和回复的数据包；
''' 数据包为应用层软件和物理层通讯的中间环节；
''' 数据包实现了数据到网络传输字符串的双向转换；
''' 数据包不直接处理通讯任务。
''' </summary>
''' <remarks></remarks>
Public MustInherit Class PacketProtocolBase
    Implements System.IDisposable
    Implements IPacketString

    Public Property mImportant As Boolean Implements IPacket.mImportant

    '向串口写入的命令
    ''' <summary>
    ''' 向串口通讯写入的数据字符串
    ''' </summary>
    ''' <remarks></remarks>
    Public Property mBufferString As String Implements IPacketString.mBufferString

    ''' <summary>
    ''' 命令识别码，用来应答回复对应哪个命令，目前用于检验：对应上了的回复数据才有效
    ''' </summary>
    ''' <remarks></remarks>
    Public Property mCommandKey As Object Implements IPacket.mCommandKey

    ''' <summary>
    ''' Holds the bytes written to or read from the link. It is set by pack or parse.
    ''' </summary>
    Public Property mBuffer As Byte() Implements IPacket.mBuffer

    Public Property mCommConfig As IComBaseConfig Implements IPacket.mCommConfig

    ''' <summary>
    ''' 标示命令是否代理发送：模拟界面操作发送的命令就是代理发送的命令，否则是自发送的命令；
    ''' 用于区分通讯后处理：代理命令需要将回复转发到对应界面，自发送命令则只需保存到数据库等处理
    ''' </summary>
    ''' <remarks></remarks>
    Public Property mIsProxyCommand As Boolean Implements IPacket.mIsProxyCommand

    ''' <summary>
    ''' Stamped in ProtocolJSW.sendCommandBase when the packet becomes the pending request.
    ''' </summary>
    Public Property mIOTime As Date Implements IPacket.mIOTime
    Public Property mTryCounter As Integer Implements IPacket.mTryCounter

    Public MustOverride Function toHexString() As String Implements IPacket.toHexString

    Public MustOverride Function parse(pFrame As String) As HandleResult Implements IPacketString.parse

    ''' <summary>
    ''' Only replies arrive as bytes; PacketJSWResponse overrides this.
    ''' </summary>
    Public Overridable Function parse(pFrame As Byte()) As HandleResult Implements IPacket.parse
        Throw New NotImplementedException()
    End Function


    Public MustOverride Function pack() As HandleResult Implements IPacket.pack


#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' 检测冗余的调用

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated Dispose calls harmless. Nothing is released here yet.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic 添加此代码是为了正确实现可释放模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        ' No finalizer is declared here; this only stops one in a subclass from running after an
        ' explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
