' Event-argument types for gauge notifications: an overall status change, a per-value status
' change identified by EnumGaugeValueType, and a mission notice. GaugeMissionEventArgs reuses the
' info, status and user-data fields of MMSMessageArgs rather than declaring its own.
Imports Lorvinix.ProtocolParse
Imports BelreMex

''' <summary>
''' 仪表状态改变
''' </summary>
''' <remarks></remarks>
Public Class GaugeStatusChangedEventArgs
    Inherits EventArgs
    Public mGaugeStatus As BelreMex.EMGaugeStatus
    Public mMessage As String
    Public Sub New(pGaugeStatus As BelreMex.EMGaugeStatus, pMessage As String)
        mGaugeStatus = pGaugeStatus
        mMessage = pMessage
    End Sub
End Class

''' <summary>
''' 仪表数值单项改变
''' </summary>
''' <remarks></remarks>
Public Class GaugeValueStatusChangedEventArgs
    Inherits EventArgs
    Public mGaugeValueType As BelreMex.EnumGaugeValueType
    Public mValueStatus As String
    Public Sub New(pGaugeValueType As BelreMex.EnumGaugeValueType, pValueStatus As String)
        mGaugeValueType = pGaugeValueType
        mValueStatus = pValueStatus
    End Sub
End Class

''' <summary>
''' Has no constructor of its own, so its fields stay unset until a subclass or caller assigns them.
''' </summary>
Public Class MMSMessageArgs
    Inherits EventArgs
    Public mInfo As String
    Public minfoStatus As BelreMex.EnumMessageStatus
    Public muserData As Object
End Class

Public Class GaugeMissionEventArgs
    Inherits MMSMessageArgs
    Public mGaugeMission As BelreMex.EnumGaugeMission

    Public Sub New(pGaugeStatus As BelreMex.EnumGaugeMission, pMessage As String, pMessageStatus As BelreMex.EnumMessageStatus)
        Me.mGaugeMission = pGaugeStatus
        mInfo = pMessage
        minfoStatus = pMessageStatus
    End Sub
    Public Sub New(pGaugeStatus As BelreMex.EnumGaugeMission, pmessage As String, pmessageStatus As BelreMex.EnumMessageStatus, puserData As Object)
        ' Chains to the three-argument constructor, then adds the user data, which is otherwise
        ' left as Nothing.
        Me.New(pGaugeStatus, pmessage, pmessageStatus)
        muserData = puserData
    End Sub
End Class
