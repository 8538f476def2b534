' Provides one application-wide hub for communication-log, connection-change, message-display and
' app-status events, along with the argument classes those events carry. Most raise methods take
' the sender from the caller; raiseCommIOEvent always passes the hub. Each method first checks the
' event's hidden backing delegate field, named after the event plus "Event", which VB generates
' automatically. When no handler is attached, no argument object is built.
Imports Lorvinix.ShareModule
Imports Lorvinix.ProtocolParse

Public Class MyEvent
#Region "通讯日志"

    Public Event eCommIO As CommIOEventHandler

#End Region

#Region "通信连接状态"
    Public Event eCommConnectChanged As EventHandler(Of CommConnectChangedArgs)
#End Region

#Region "开关量改变,火焰检测器/数字量输入输出; 大屏幕"
    '系统级别流程控制信号;

    Public Event eMessageShow As MessageShowEventHandler

#End Region

#Region "general"
    Public Sub raiseMessageShowEvent(ByVal sender As Object, _
                              ByVal pInfo As String, _
                              ByVal pMessageStatus As EMMessageStatus, _
                              Optional ByVal pMsgLocation As EMMessageShowLocation = EMMessageShowLocation.none)
        ' eMessageShowEvent is the delegate field VB generates for eMessageShow; RaiseEvent alone
        ' would also do nothing when it is Nothing, but the check skips building the args.
        If Not eMessageShowEvent Is Nothing Then

            ' MyMessageEventArgs copies pInfo into both mInfo and myValue; the location defaults
            ' to none here, not to the class default statusControl2.
            RaiseEvent eMessageShow(sender, New MyMessageEventArgs(pMsgLocation, _
                                                                   pInfo, _
                                                                   pMessageStatus))
        End If

    End Sub
#End Region



#Region "通信连接状态"
    Public Sub raiseCommConnectChanged(ByVal sender As Object, _
                                       ByVal pGID As Guid, _
                                       ByVal pConnected As Boolean)
        If Not eCommConnectChangedEvent Is Nothing Then _
            RaiseEvent eCommConnectChanged(sender, New CommConnectChangedArgs(pGID, pConnected))
    End Sub
#End Region


#Region "通讯日志"


    Public Sub raiseCommIOEvent(ByVal pCommMessageClass As EMCommMessageClass, _
                                    ByVal pPacket As Lorvinix.ProtocolParse.IPacket, _
                                    Optional ByVal pUserData As String = "")

        ' Unlike the other raise methods, this one always uses the hub itself as the sender.
        If Not eCommIOEvent Is Nothing Then RaiseEvent eCommIO(Me, New CommIOEventArgs(pCommMessageClass, pPacket, pUserData))

    End Sub
#End Region

#Region "ValueChanged"
    Public Event eAppStatusChange As AppStatusChangeEventHandler
    Public Sub raiseAppStatusEvent(ByVal sender As Object, _
                                   ByVal pEvent As EMAppStatu, ByVal theValue As Object)
        If Not eAppStatusChangeEvent Is Nothing Then _
            RaiseEvent eAppStatusChange(sender, New AppStatusChangeEventArgs(pEvent, theValue))
    End Sub
#End Region
End Class

#Region "GUI provided events and ars"
#Region "定义系统级事件参数"

Public Class CommIOEventArgs
    Inherits System.EventArgs
    ''' <summary>
    ''' No constructor sets this, so it stays False unless a caller assigns it after construction.
    ''' </summary>
    Public mIsASCII As Boolean = False
    Public mPacket As Lorvinix.ProtocolParse.IPacket

    Public mCommMessageClass As EMCommMessageClass = EMCommMessageClass.send
    Public mCommUserData As String
    Public Sub New(ByVal pCommMessageClass As EMCommMessageClass, _
                   ByVal pPacket As Lorvinix.ProtocolParse.IPacket, _
                   ByVal pUserData As String)
        mCommMessageClass = pCommMessageClass
        mPacket = pPacket
        mCommUserData = pUserData
    End Sub

End Class
#End Region
#End Region

#Region "定义事件参数"
Public Class MyEventArgs
    Inherits System.EventArgs
    Public mInfo As String
    Public myValue As Object
    Public Sub New()

    End Sub

    Public Sub New(ByVal pInfo As String, ByVal pValue As Object)
        mInfo = pInfo
        myValue = pValue
    End Sub
End Class

Public Class MyMessageEventArgs
    Inherits MyEventArgs

    ''' <summary>
    ''' statusControl2 applies only to the one-argument constructor; the three-argument constructor
    ''' always overwrites it.
    ''' </summary>
    Public mShowLocation As EMMessageShowLocation = EMMessageShowLocation.statusControl2
    Public mMessageStatus As EMMessageStatus


    Public Sub New(ByVal pValue As String)
        ' Only myValue is set here, so mInfo stays Nothing for messages built this way.
        myValue = pValue
        mMessageStatus = EMMessageStatus.common
    End Sub
    Public Sub New(ByVal pType As EMMessageShowLocation, _
                   ByVal pInfo As String, _
                   ByVal pStatus As EMMessageStatus)
        mShowLocation = pType
        myValue = pInfo
        mInfo = pInfo
        mMessageStatus = pStatus
    End Sub

End Class

Public Class AppStatusChangeEventArgs
    Inherits MyEventArgs
    Public mGlobalStatus As EMAppStatu

    Public Sub New(ByVal pEvent As EMAppStatu)
        mGlobalStatus = pEvent
        ' Stores a boxed Integer 0, not Nothing, when the caller gives no value.
        myValue = 0
    End Sub

    Public Sub New(ByVal pEvent As EMAppStatu, _
                   ByVal pValue As Object)
        mGlobalStatus = pEvent
        myValue = pValue
    End Sub

End Class

Public Class CommConnectChangedArgs
    Inherits System.EventArgs
    Public Sub New(ByVal pGID As System.Guid, _
                   ByVal pConnected As Boolean)
        mConnected = pConnected
        ' mGID identifies which connection changed, so handlers can match it against the Guid of
        ' the object they track.
        mGID = pGID
    End Sub

    Public mConnected As Boolean
    Public mGID As Guid
End Class
#End Region
