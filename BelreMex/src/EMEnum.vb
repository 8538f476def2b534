''' <summary>
''' Each protocol is a distinct power of two.
''' </summary>
Public Enum EMProtocolType
    enraf_GPU = &H1
    modbus_RTU = &H2
    gpu_UDP = &H4
    modbus_TCP = &H8
End Enum

''' <summary>
''' Modbus常用功能码
''' </summary>
''' <remarks></remarks>
Public Enum EMModbusFunction
    noneOrAll = &H0
    cReadCoils = &H1
    cReadDiscreteInputs = &H2
    cReadHoldingRegister = &H3
    cReadInputRegister = &H4
    cWriteSingleCoil = &H5
    cWriteMultipleCoils = &HF
End Enum

''' <summary>
''' modbus数据类型
''' </summary>
''' <remarks></remarks>
Public Enum EMModubsDataType
    ''' <summary>
    ''' Values double from &amp;H1 to &amp;H1000, one bit per type; Int16 to Double below are other names for em types, DISCRET_INPUT to PLCF types of their own.
    ''' </summary>
    emInt16 = &H1                 '.net :Int16
    emUInt16 = &H2
    emInt32 = &H4                 '.net :Int32
    emUInt32 = &H8
    emSingle = &H10               '.net :BitConverter.ToSingle
    emDouble = &H20
    emBit = &H40                  '.net :BitConverter.ToBoolean

    emSwappedSingle = &H80    '交换码(byte[4]排列>> 交换第3位和第4位 >> 第2位和第1位)
    emSwappedDouble = &H100   '交换码(byte[8]排列>> 交换第7位和第8位 >> 第5位和第6位 >> 第3位和第4位 >> 第1位和第2位)
    ' The names TorroFen uses for the same types.
    Int16 = emInt16
    UInt16 = emUInt16
    Int32 = emInt32
    UInt32 = emUInt32
    Float = emSingle
    [Single] = emSingle
    [Double] = emDouble
    DISCRET_INPUT = &H200
    INPUT_REGISTER = &H400
    HOLDING_REGISTER = &H800
    PLCF = &H1000
End Enum

''' <summary>
''' 通讯设备协议
''' </summary>
Public Enum EMCommDevProtocol
    ModbusTcpServer = 1
End Enum

''' <summary>
''' Numbering starts at 1, so 0, the default of an unset field, is not a named status.
''' </summary>
Public Enum EMGaugeStatus
    normal = 1                                 '正常
    alarmH = 2                                 '高报
    alarmHH = 3                                '高高报
    alarmL = 4                                 '低报
    alarmLL = 5                                '低低报
    alarmFault = 6                              '异常报
    disconnect = 7                             '通讯断开
    other = 8                                   '其他
End Enum
