Public Enum EnumTemMeasureType
    none = 1                   '无
    singleTem = 2              '单点
    multiTem = 3               '多点
End Enum

Public Enum EnumPressMeasureType
    P1 = 1                    '电涡流液压传感器P1
    P2 = 2                    '电涡流液压传感器P2
    P3 = 3                    '电涡流液压传感器P3
End Enum

''' <summary>
''' Values 2, 4 and 8 are powers of two; 1 is not used.
''' </summary>
Public Enum EnumDensityMeasureType
    SERVO = 2                 'SERVO系统
    HIMS = 4                 '双平 
    HTG = 8                 '恒温罐密度测试
End Enum

Public Enum EnumGaugeClass
    enrafLeidaGauge = 1        'enraf雷达表(象TankRadar NG2灌)
    enrafServoGauge = 2        'enraf伺服表,现场伺服(TANK PILOT)或机械式(849表)
    modbusGauge = 3            'Modbus表(saab/rosemount/endress)
End Enum

''' <summary>
''' Each Begin value is even and its End is the next number, for example densityMeasureBegin 6 and
''' densityMeasureEnd 7; measureProgress and measureHalt have no pair.
''' </summary>
Public Enum EnumGaugeMission
    measureProgress = 1         '测量状态
    waterMeasureBegin = 2       '测水开始
    waterMeasureEnd = 3         '测水完成
    getErrorCodeBegin = 4       '获取错误码开始
    getErrorCodeEnd = 5         '获取错误码完成
    densityMeasureBegin = 6     '密度测量开始
    densityMeasureEnd = 7       '密度测量完成
    temMeasureBegin = 8         '测温开始
    temMeasureEnd = 9           '测温完成
    avgTemMeasureBegin = 10      '平均温开始
    avgTemMeasureEnd = 11        '平均温结束
    manualCommandMeasureBegin = 12       '手动命令测量开始
    manualCommandMeasureEnd = 13        '手动命令测量结束
    pressMeasureBegin = 14              '电涡流压力测量开始
    pressMeasureEnd = 15                '电涡流压力测量完成
    measureHalt = 16                    '测量任务中止
End Enum

''' <summary>
''' 数据库值类型
''' </summary>
''' <remarks></remarks>
Public Enum EnumGaugeValueType
    level = 1                                      '液位
    waterLevel = 2                                 '界面
    temperature = 3                                '介质温度
    servoDensity = 4                               'SERVO密度
    ''' <summary>
    ''' The groups are contiguous: R0 to R9 are 5 to 14, D0 to D9 15 to 24, U0 to UF 26 to 41, V0 to
    ''' VF 42 to 57; for example, R7 is 12 and UA is 36.
    ''' </summary>
    R0 = 5                                         'HMS双平 R0
    R1 = 6
    R2 = 7
    R3 = 8
    R4 = 9
    R5 = 10
    R6 = 11
    R7 = 12
    R8 = 13
    R9 = 14
    D0 = 15                                        'HMS双平 D0
    D1 = 16
    D2 = 17
    D3 = 18
    D4 = 19
    D5 = 20
    D6 = 21
    D7 = 22
    D8 = 23
    D9 = 24
    TP = 25                                        'HMS双平 TP
    U0 = 26
    U1 = 27
    U2 = 28
    U3 = 29
    U4 = 30
    U5 = 31
    U6 = 32
    U7 = 33
    U8 = 34
    U9 = 35
    UA = 36
    UB = 37
    UC = 38
    UD = 39
    UE = 40
    UF = 41
    V0 = 42
    V1 = 43
    V2 = 44
    V3 = 45
    V4 = 46
    V5 = 47
    V6 = 48
    V7 = 49
    V8 = 50
    V9 = 51
    VA = 52
    VB = 53
    VC = 54
    VD = 55
    VE = 56
    VF = 57
    MO = 58                                     'HMS双平 MO
    MK = 59                                     'HMS双平 MK
    MI = 60                                     'HMS双平 MI
    ES = 61                                     'HMS双平 Es读数
    ''' <summary>
    ''' These P1 to P3 are 62 to 64, unlike EnumPressMeasureType, where the same names are 1 to 3.
    ''' </summary>
    P1 = 62
    P2 = 63
    P3 = 64
    QQ = 65                                     'HMS双平 QQ
    DQ = 66                                     'HMS双平 DQ
    SC = 67                                     'HMS双平 SC
    AP = 68                                     'HMS双平 压力AP
    AG = 69                                     'HMS双平 液位AG
    EP = 70                                     'HMS双平 EP
    I1 = 71                                     'HMS双平 I1
    I2 = 72                                     'HMS双平 I2
    I3 = 73                                     'HMS双平 I3
    EM = 74                                     'HMS双平 EM
    EH = 75                             'HMS双平 EH
    EE = 76                             'HMS双平 EE
    dobberLevel = 77                                        '浮子标尺所在液位
    measureDensity = 78                 'sp09/10两线协议密度
    ''' <summary>
    ''' The underscore is needed because an identifier cannot start with a digit; 79 and 81 to 89
    ''' are unused.
    ''' </summary>
    _3A = 80                             '3A慢速采样电流值
    refDensity = 90                 '计量参考密度
    vcf = 91                                '体积修正系数VCF
    gtov = 92
    hyCorrectionVol = 93
    tov = 94
    waterVolume = 95
    gov = 96
    gsv = 97
    tgsv = 98
    avaiableRoom = 99
    avaiableProduct = 100
    flow = 101                              '瞬时流量
    massInAir = 102                     '干空气下的质量
    totalMass = 103                     '总质量
    obsDensity = 104
    obsTem = 105
    MultiPointTemperature1 = 106                '多点温度
    MultiPointTemperature2 = 107
    MultiPointTemperature3 = 108
    MultiPointTemperature4 = 109
    MultiPointTemperature5 = 110
    MultiPointTemperature6 = 111
    MultiPointTemperature7 = 112
    MultiPointTemperature8 = 113
    MultiPointTemperature9 = 114
    MultiPointTemperature10 = 115
    MultiPointTemperature11 = 116
    MultiPointTemperature12 = 117
    MultiPointTemperature13 = 118
    MultiPointTemperature14 = 119
    MultiPointTemperature15 = 120
    MultiPointTemperature16 = 121
    Pressure1 = 122                                '压力

End Enum
