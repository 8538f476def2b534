{
  "1#": {
    "lineCode": "1#",
    "mName": "1#线",
    "mCommPort": "/tmp/ttyLine0",
    "baudRate": 9600,
    "parity": 0,
    "dataBits": 8,
    "stopBits": 1,
    "flowCtrl": 0,
    "mDeviceAddress": "1",
    "mProtocolType": 1,
    "mRetry": 1,
    "mIntervalMSecond": 500,
    "mDelayMSecond": 500,
    "mTableName": "tLine1",
    "mDataConfig": [
      { "controlType": "4", "dataAddress": "0340", "mShowIndex": 1, "mTitle_CN": "1号筒体温度", "mUnit": "DEG", "mTitle": "CYLINDER 1 TEMP.", "mModbusAddress": 1, "mDataType": 16, "mDefaultView": true },
      { "controlType": "4", "dataAddress": "0342", "mShowIndex": 2, "mTitle_CN": "螺杆转速", "mUnit": "RPM", "mTitle": "SCREW SPEED", "mModbusAddress": 3, "mDataType": 2, "mDefaultView": true },
      { "controlType": "4", "dataAddress": "0344", "mShowIndex": 3, "mTitle_CN": "熔体压力", "mUnit": "KPA", "mTitle": "MELT PRESSURE", "mModbusAddress": 5, "mDataType": 4, "mDefaultView": false }
    ]
  },
  "2#": {
    "lineCode": "2#",
    "mName": "2#线",
    "mCommPort": "/tmp/ttyLine1",
    "baudRate": 9600,
    "parity": 0,
    "dataBits": 8,
    "stopBits": 1,
    "flowCtrl": 0,
    "mDeviceAddress": "1",
    "mProtocolType": 1,
    "mRetry": 1,
    "mIntervalMSecond": 500,
    "mDelayMSecond": 500,
    "mTableName": "tLine2",
    "mDataConfig": [
      { "controlType": "4", "dataAddress": "0350", "mShowIndex": 1, "mTitle_CN": "机头温度", "mUnit": "DEG", "mTitle": "DIE TEMP.", "mModbusAddress": 10, "mDataType": 1, "mDefaultView": false },
      { "controlType": "4", "dataAddress": "0352", "mShowIndex": 2, "mTitle_CN": "牵引速度", "mUnit": "M/MIN", "mTitle": "LINE SPEED", "mModbusAddress": 12, "mDataType": 32, "mDefaultView": false },
      { "controlType": "4", "dataAddress": "0354", "mShowIndex": 3, "mTitle_CN": "总长度", "mUnit": "M", "mTitle": "TOTAL LENGTH", "mModbusAddress": 16, "mDataType": 8, "mDefaultView": false }
    ]
  }
}
