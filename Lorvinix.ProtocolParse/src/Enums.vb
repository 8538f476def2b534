''' <summary>
''' How ProtocolParse cuts frames out of the received bytes; see its constructor and handleMessage.
''' </summary>
Public Enum EMParseType
    byContent
    userDefind
    common
    enrafGPU
    modbusTcpRespose
    modbusTcpRequest
    modbusRequest
End Enum

''' <summary>
''' The check bytes ending a frame. none and noneCheck mean the same.
''' </summary>
Public Enum EMCheckType
    noneCheck = 0
    none = 0
    crcCheck
    andCheck
    enrafCheck
    userCheck
End Enum

''' <summary>
''' Receives each chunk of bytes an IOAdapterBase reads.
''' </summary>
Public Delegate Sub DGReceiveData(pMessage As Byte())
