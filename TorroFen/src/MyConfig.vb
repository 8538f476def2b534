''' <summary>
''' Loads and saves one serial-port configuration (Config_CIU) as XML in the current user's
''' application data folder. loadData must run before mCurrentCommConfig is read; until then the
''' property returns Nothing. When the file is missing, fails to deserialize or yields Nothing,
''' loadConfigComm falls back to built-in defaults. saveConfig writes mConfigComm back and replaces
''' the whole file.
''' </summary>
Public Class MyConfig
#Region "当前串口的通讯设置; 对应2束光纤转1口串行接口"
    Public mConfigComm As Config_CIU

    Public ReadOnly Property mCurrentCommConfig() As Config_CIU
        Get
            Return mConfigComm
        End Get
    End Property
#End Region
    Public Sub loadData()
        loadConfigComm()
    End Sub


    Private Sub loadConfigComm()
        ' Uses the same path as saveConfig; both must change together or settings are saved where
        ' they are never loaded.
        Dim fileName As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & "\MAX_GaugeDebug.xml"
        If System.IO.File.Exists(fileName) Then
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(Config_CIU))

            Try

                Using stream As New System.IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Dim configuration As Config_CIU
                    ' On any exception the user is shown a message and mConfigComm is left
                    ' unchanged, so the defaults below apply only if it was still Nothing.
                    configuration = CType(serializer.Deserialize(stream), Config_CIU)
                    If Not configuration Is Nothing Then
                        mConfigComm = configuration
                    End If
                End Using
            Catch ex As Exception
                MsgBox("当前配置文件已损坏，将自动使用默认设置。", MsgBoxStyle.OkOnly, My.Settings.projectName)
            End Try
        End If

        If mConfigComm Is Nothing Then
            ' Defaults give 9600 baud, 7 data bits, even parity, one stop bit and no handshake.
            mConfigComm = New Config_CIU(True)
            With mConfigComm
                .baudRate = 9600
                ' Uses the first port name Windows reports, or none when it reports none.
                .commPort = My.Computer.Ports.SerialPortNames.FirstOrDefault()
                .dataBits = 7
                .fCIUAddress = 0
                .mDelayMSecond = 3000
                .flowCtrl = IO.Ports.Handshake.None
                .mRemark = String.Empty
                .parity = IO.Ports.Parity.Even
                .mProtocolType = EMProtocol.c_P_自有通讯协议
                .stopBits = IO.Ports.StopBits.One
            End With
        End If
    End Sub
    Public Sub saveConfig()
        If (mConfigComm Is Nothing = False) Then
            Dim fileName As String = _
                       My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & _
                       "\MAX_GaugeDebug.xml"

            '建立该文件夹对应的文件
            Dim FilePermission As _
                New System.Security.Permissions.FileIOPermission(Security.Permissions.FileIOPermissionAccess.Write, fileName)

            Try
                ' If write permission is denied the user is told and the method returns without
                ' touching the file.
                FilePermission.Demand()
            Catch ex As System.Security.SecurityException
                MsgBox("没有得到写入配置信息的权限,无法保存配置", _
                       MsgBoxStyle.OkOnly, My.Application.Info.ProductName)
                Return
            End Try
            Dim aSerializer As _
                New System.Xml.Serialization.XmlSerializer(GetType(Config_CIU))

            Using stream As New System.IO.FileStream(fileName, _
                            IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                aSerializer.Serialize(stream, mConfigComm)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Never created in this class, so it is Nothing until someone assigns it.
    ''' </summary>
    Public mLockDSGauge As System.Threading.ReaderWriterLock

End Class
