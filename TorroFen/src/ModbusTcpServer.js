{
  "mName": "Modbus TCP",
  "mDeviceAddress": "127.0.0.1",
  "mCommPort": 5020,
  "mCellAddress": 1,
  "mDisableTestValue": false
}
