Imports Lorvinix.ShareModule
#Region "Enum"

''' <summary>
''' Values are powers of two so several can be combined with Or. none is implicitly 0.
''' </summary>
Public Enum EMMessageStatus
    none
    common = 1
    alarm = 2
    hasError = 4
    success = 8
    fail = 16
End Enum

''' <summary>
''' These are also powers of two, but UCRalteRiaComm.commIO matches each value exactly, so a
''' combined value lights nothing.
''' </summary>
Public Enum EMCommMessageClass
    send = 1
    receive = 2
    sendFail = 4
    receiveFail = 8

End Enum
''' <summary>
''' 应用状态
''' </summary>
''' <remarks></remarks>
Public Enum EMAppStatu
    init = 1

    timeoutLeave = 6
    softAuthorization = 7
    debug = 10 '调试
End Enum

Public Enum EMMessageShowLocation
    none = 0
    ''' <summary>
    ''' 状态控件2
    ''' </summary>
    ''' <remarks></remarks>
    statusControl2 = 2
    ''' <summary>
    ''' 消息框
    ''' </summary>
    ''' <remarks></remarks>
    messageBox = 3
    ''' <summary>
    ''' 状态控件
    ''' </summary>
    ''' <remarks></remarks>
    statusControl = 4


End Enum

''' <summary>
''' Config_CIU's protocol (MyConfig's default).
''' </summary>
Public Enum EMProtocol
    c_P_自有通讯协议 = 1
End Enum

Public Enum EMModbusExportDataMode
    ''' <summary>
    ''' 标准模式，导出数组 realdate ,data type
    ''' </summary>
    ''' <remarks></remarks>
    standard = 1
    ''' <summary>
    ''' int16 模式
    ''' </summary>
    ''' <remarks></remarks>
    Int16Mode = 2
End Enum
#End Region

#Region "Class"
Public Class ValueObject
    Implements IComparable
    ''' <summary>
    ''' These strings must match the property names text and theValue, because list controls bind to
    ''' members by name.
    ''' </summary>
    Public Const displayMemeber As String = "text"
    Public Const valueMember As String = "theValue"
    Public Property text As String
    Public Property theValue() As Object
    ''' <summary>
    ''' Equality follows CompareTo, so "5" and 5 are equal, while 2.4 and 2 are not.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.CompareTo(obj) = 0
    End Function
    Public Sub New(ByVal pText As String, ByVal pValue As Object)
        text = pText
        theValue = pValue
    End Sub
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' This instance sorts before Nothing and before objects of any other type.
        If obj Is Nothing Then
            Return -1
        Else
            If TypeOf obj Is ValueObject Then

                Dim other As ValueObject = obj

                If theValue Is Nothing AndAlso other.theValue Is Nothing Then
                    Return 0
                End If

                If IsNumeric(Me.theValue) AndAlso IsNumeric(other.theValue) Then
                    ' Numbers compare by value, so 2.4 sorts after 2.
                    Return Val(Me.theValue).CompareTo(Val(other.theValue))
                End If

                ' This is reached when either value is non-numeric. It compares the text of both
                ' values with String.Compare, which depends on the current culture; Nothing sorts
                ' first.
                Return String.Compare(Me.theValue?.ToString, other.theValue?.ToString)
            Else
                Return -1
            End If
        End If

    End Function
    Public Overrides Function ToString() As String
        Return text
    End Function


End Class

#End Region

#Region "Handler"
Public Delegate Sub CommIOEventHandler(sender As Object, e As CommIOEventArgs)
Public Delegate Sub GaugeValueStatusChangedEventHandler(sender As GaugeBase, e As GaugeValueStatusChangedEventArgs)
Public Delegate Sub GaugeStatusChangedEventHandler(sender As GaugeBase, e As GaugeStatusChangedEventArgs)
Public Delegate Sub GaugeMissionEventHandler(sender As GaugeBase, e As GaugeMissionEventArgs)
Public Delegate Sub MessageShowEventHandler(sender As Object, e As MyMessageEventArgs)
Public Delegate Sub InstrumentMessageReceivedEventHandler(sender As Object, e As ProtocolDataEventArgs)
Public Delegate Sub InstrumentMessageNotReceiveEventHandler(sender As ProtocolBase, e As ProtocolErrorDataEventArgs)
Public Delegate Sub GaugeValueReceivedEventHandler(ByVal sender As GaugeBase, ByVal e As GaugeValueReceivedEventArgs)
Public Delegate Sub AppStatusChangeEventHandler(ByVal sender As Object, ByVal e As AppStatusChangeEventArgs)
#End Region

#Region "Interface"
Public Interface IFormPartContainer
    Inherits IMMSControl
    Sub checkControl(sender As Object, pIsChange As Boolean)

End Interface
Public Interface IFormPart
    Inherits IMMSControl
    Event eChanged As System.EventHandler

End Interface

Public Interface IMMSControl

    Function checkReady(pThrowException As Boolean) As Boolean

    ''' <summary>
    ''' 加载数据
    ''' </summary>
    ''' <remarks></remarks>
    Sub loadData()

    ''' <summary>
    ''' 保存数据
    ''' </summary>
    ''' <param name="pSaveToStorage"></param>
    ''' <remarks></remarks>
    Sub saveData(pSaveToStorage As Boolean)
    Property mLoaded As Boolean
End Interface
#End Region
