''' <summary>
''' Builds text/value pairs for serial-port and process-priority settings for use in combo boxes.
''' Every get…List method appends to the single m_enumList and returns that same list. Calling two
''' of them, or one twice, on an instance without clear in between therefore mixes or repeats
''' entries. bindCommPriority binds through the member names "text" and "theValue" of ValueObject.
''' getActiveComList lists the port names the system reports at call time. The shared …Text
''' functions turn one enum value back into a label and fall back to an unknown-type label.
''' </summary>
Public Class EnumProvider
    Protected m_enumList As List(Of ValueObject) = New List(Of ValueObject)
    Public Sub New()
    End Sub
    Public Sub clear()
        m_enumList.Clear()

    End Sub

    Public Sub add(pText As String, pValue As Object)
        m_enumList.Add(New ValueObject(pText, pValue))
    End Sub

    Public Function getCommPriorityList() As List(Of ValueObject)
        add("普通级", Diagnostics.ProcessPriorityClass.Normal)
        add("优先级", Diagnostics.ProcessPriorityClass.AboveNormal)
        add("高优先级", Diagnostics.ProcessPriorityClass.High)
        add("实时级", Diagnostics.ProcessPriorityClass.RealTime)
        Return m_enumList
    End Function
    Public Sub bindCommPriority(ByVal pComboBox As ComboBox)
        pComboBox.DisplayMember = "text"
        pComboBox.ValueMember = "theValue"
        pComboBox.DataSource = getCommPriorityList()
    End Sub

    Public Function getBaudRateList() As List(Of ValueObject)

        add("300", 300)
        add("600", 600)
        add("1200", 1200)
        add("2400", 2400)
        add("4800", 4800)
        add("9600", 9600)
        add("19200", 19200)
        add("38400", 38400)
        add("56000", 56000)
        add("115200", 115200)

        Return m_enumList
    End Function
    Public Function getParityList() As List(Of ValueObject)
        add("无校验", IO.Ports.Parity.None)
        add("校验位为1 Mark", IO.Ports.Parity.Mark)
        add("偶校验为0 Space", IO.Ports.Parity.Space)
        add("偶校验 Even", IO.Ports.Parity.Even)
        add("奇校验 Odd", IO.Ports.Parity.Odd)
        Return m_enumList
    End Function
    Public Shared Function getParityText(ByVal parityValue As IO.Ports.Parity) As String
        Select Case parityValue
            Case IO.Ports.Parity.None : Return "无校验"
            Case IO.Ports.Parity.Mark : Return "校验位为1"
            Case IO.Ports.Parity.Space : Return "偶校验为0"
            Case IO.Ports.Parity.Even : Return "偶校验"
            Case IO.Ports.Parity.Odd : Return "奇校验"
        End Select
        Return "未知类型"
    End Function

    Public Function getDataBitsList() As List(Of ValueObject)
        add("7位数据位", 7)
        add("8位数据位", 8)
        Return m_enumList
    End Function

    Public Function getStopBitsList() As List(Of ValueObject)
        add("1位", IO.Ports.StopBits.One)
        add("1.5位", IO.Ports.StopBits.OnePointFive)
        add("2位", IO.Ports.StopBits.Two)
        Return m_enumList
    End Function

    Public Shared Function getStopBitsText(ByVal theValue As IO.Ports.StopBits) As String
        Select Case theValue
            Case IO.Ports.StopBits.None : Return "无停止位"
            Case IO.Ports.StopBits.One : Return "1位"
            Case IO.Ports.StopBits.OnePointFive : Return "1.5位"
            Case IO.Ports.StopBits.Two : Return "2位"
        End Select
        Return "未知类型"
    End Function
    Public Function getHandShakeTypeList() As List(Of ValueObject)
        add("无", IO.Ports.Handshake.None)
        add("Xon/Xoff", IO.Ports.Handshake.XOnXOff)
        add("RTS", IO.Ports.Handshake.RequestToSend)
        add("RTS And Xon/Xoff", IO.Ports.Handshake.RequestToSendXOnXOff)
        Return m_enumList
    End Function
    Public Shared Function getHandShakeTypeText(ByVal theValue As IO.Ports.Handshake) As String
        Select Case theValue
            Case IO.Ports.Handshake.None : Return "无"
            Case IO.Ports.Handshake.XOnXOff : Return "Xon/Xoff"
            Case IO.Ports.Handshake.RequestToSend : Return "RTS"
            Case IO.Ports.Handshake.RequestToSendXOnXOff : Return "RTS And Xon/Xoff"
        End Select
        Return "未知类型"
    End Function


    Public Function getActiveComList() As List(Of ValueObject)
        Dim strPorts = IO.Ports.SerialPort.GetPortNames()
        For Each strPort In strPorts
            add(strPort, strPort)
        Next
        Return m_enumList
    End Function
End Class
