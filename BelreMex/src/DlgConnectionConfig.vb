' A dialog for editing SQL Server connection settings held in one SqlConnectionStringBuilder. A
' caller can hand in a builder with myConnectionBuilder or a connection string with
' repaireConnection, show the dialog, and read the builder back after OK. Load copies the builder
' into the controls, and gatherConfig rebuilds it from the controls before testing, accepting or
' attaching. The m_connectionOK flag is shared across the form: a successful test sets it, any
' edit routed through checkControl clears it, and OK offers a test only while it is false. The
' attach button connects to master with the current settings and runs CREATE DATABASE ... FOR
' ATTACH.
Option Strict On
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class DlgConnectionConfig
    '连接字符串段生成器
    Private m_connStrBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder
    '测试用连接是否正常生成
    Private m_connectionOK As Boolean
    '对话框返回的连接字符串段生成器
    Property myConnectionBuilder() As System.Data.SqlClient.SqlConnectionStringBuilder
        Get
            Return m_connStrBuilder
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnectionStringBuilder)
            ' Whatever builder is set before the dialog loads decides what Load shows in the
            ' controls; after OK it holds what gatherConfig last wrote.
            m_connStrBuilder = value
        End Set
    End Property

    '修复连接配置时调用
    Public Sub repaireConnection(ByVal connectionString As String)
        OK_Button.Text = "确定"
        ' A fresh builder keeps values from an earlier use of the dialog from carrying over.
        m_connStrBuilder = New SqlConnectionStringBuilder
        ' A null or empty string leaves the new builder empty, so the dialog opens with blank
        ' fields.
        If Not String.IsNullOrEmpty(connectionString) Then
            Try
                m_connStrBuilder.ConnectionString = connectionString
            Catch ex As Exception
                ' A string the builder cannot parse throws here, and the catch empties the builder
                ' instead of failing the dialog.
                m_connStrBuilder.ConnectionString = System.String.Empty
            End Try
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Gathering first means the test below uses what is on screen now, not the values shown at
        ' load.
        gatherConfig()
        ' The question is skipped when a test already succeeded and nothing was edited since.
        If Not m_connectionOK Then
            If MsgBox("是否测试设置的连接信息可以正常连接?", MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
                If Not testConnection() Then
                    '数据库无法连接,是否继续?
                    If MsgBox("数据库无法正常连接,是否继续?", MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.No Then
                        ' Only a No to this second prompt keeps the dialog open; declining the
                        ' test, or accepting a failed one, still returns OK.
                        Exit Sub
                    End If
                End If
            End If
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DlgConnectionConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim scs As System.Data.SqlClient.SqlConnectionStringBuilder
        ' scs refers to the same builder object, not a copy.
        scs = m_connStrBuilder '设置对话框上的各项数值
        txtDataSource.Text = scs.DataSource
        rdoWindow.Checked = scs.IntegratedSecurity
        rdoSqlServer.Checked = Not scs.IntegratedSecurity
        txtUser.Text = scs.UserID
        txtPwd.Text = scs.Password
        ' A database file wins over a catalog: with AttachDBFilename set, the file tab is
        ' selected; otherwise a catalog selects the other tab; with neither, the tab is left as
        ' designed.
        If Not String.IsNullOrEmpty(scs.AttachDBFilename) Then
            txtDBFile.Text = scs.AttachDBFilename
            TabControl1.SelectTab(TabPage1)
        ElseIf Not String.IsNullOrEmpty(scs.InitialCatalog) Then
            txtDatabase.Text = scs.InitialCatalog
            TabControl1.SelectTab(TabPage2)
        End If
        chkUserInstance.Checked = scs.UserInstance
        ' Syncs the user and password boxes with the auth choice and clears m_connectionOK.
        checkControl(Me, e)
    End Sub

    '获取修改的参数
    Private Sub gatherConfig()
        With m_connStrBuilder
            ' Clear removes every keyword, including any the dialog has no control for, so only
            ' the fields set below survive.
            .Clear()
            .DataSource = txtDataSource.Text
            ' Only one of file or catalog is written, chosen by the selected tab.
            If TabControl1.SelectedTab.Equals(TabPage1) Then
                .AttachDBFilename = txtDBFile.Text
            Else
                .InitialCatalog = txtDatabase.Text
            End If
            .IntegratedSecurity = rdoWindow.Checked
            ' With Windows authentication the user and password stay empty after Clear.
            If .IntegratedSecurity = False Then
                .UserID = txtUser.Text
                .Password = txtPwd.Text
            End If
            ' UserInstance is set only when the checkbox is both visible and checked; otherwise it
            ' keeps the default left by Clear.
            If chkUserInstance.Visible And chkUserInstance.Checked Then
                .UserInstance = True
            End If
        End With
    End Sub


    Private Sub rdoWindow_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoWindow.CheckedChanged, rdoSqlServer.CheckedChanged
        ' Nothing happens while the form is hidden, so changes made before the dialog is shown
        ' leave the builder alone.
        If Me.Visible = False Then Exit Sub
        If rdoWindow.Checked Then
            m_connStrBuilder.IntegratedSecurity = True
            txtUser.Enabled = False
            txtPwd.Enabled = False
        Else
            m_connStrBuilder.IntegratedSecurity = False
            txtUser.Enabled = True
            txtPwd.Enabled = True
        End If
        ' Changing the auth mode also invalidates any earlier successful test.
        checkControl(sender, e)
    End Sub

    '测试连接是否可以正常打开
    Private Function testConnection() As Boolean
        Dim oConnection As New SqlConnection
        oConnection.ConnectionString = m_connStrBuilder.ConnectionString
        Try
            oConnection.Open()
            If oConnection.State = ConnectionState.Open Then
                ' The flag is set only when the state reads Open, so a later OK skips the test
                ' prompt.
                m_connectionOK = True
            End If
            Return True
        Catch ex As Exception
            m_connectionOK = False
            Return False
        Finally
            ' The connection is closed whether Open succeeded or threw.
            oConnection.Close()
        End Try
    End Function

    Private Sub txtDatabase_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDatabase.TextChanged
        ' Attaching needs a database name, so the button follows whether the name box has text.
        If txtDatabase.Text.Length > 0 Then
            btnAttachDB.Enabled = True
        Else
            btnAttachDB.Enabled = False
        End If
        checkControl(sender, e)

    End Sub
    ''' <summary>
    ''' Used to lock test, OK and cancel while an attach is in progress.
    ''' </summary>
    Private Sub setButtonEnabled(ByVal pValue As Boolean)
        btnTest.Enabled = pValue
        OK_Button.Enabled = pValue
        Cancel_Button.Enabled = pValue
    End Sub

    Private Sub btnAttachDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAttachDB.Click
        '创建附加数据库文件
        Dim oSelectFile As New FrmAttachDB
        Dim databaseMdf As String = ""
        Dim databaseLdf As String = ""
        Try
            setButtonEnabled(False)
            If oSelectFile.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                databaseMdf = oSelectFile.txtDBFile.Text
                databaseLdf = oSelectFile.txtLogFile.Text
                ' Both the data file and the log file must exist on this machine.
                If Not My.Computer.FileSystem.FileExists(databaseMdf) OrElse Not My.Computer.FileSystem.FileExists(databaseLdf) Then
                    MsgBox("数据库文件或日志文件不存在,无法附加数据库.", MsgBoxStyle.OkOnly, My.Application.Info.Title)
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            Dim databaseName As String = txtDatabase.Text
            If databaseName.Length = 0 Or databaseMdf.Length = 0 Or databaseLdf.Length = 0 Then
                MsgBox("设置信息不全,无法附加数据库", MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Exit Sub
            End If
            gatherConfig()
            ' The copy points at master because the database being attached cannot be connected to
            ' until it exists.
            Dim csbMaster As New System.Data.SqlClient.SqlConnectionStringBuilder
            csbMaster.ConnectionString = m_connStrBuilder.ConnectionString
            csbMaster.InitialCatalog = "master"
            Dim oConnection As New SqlConnection
            oConnection.ConnectionString = csbMaster.ConnectionString
            Try
                oConnection.Open()
            Catch ex As Exception
                MsgBox("连接数据库时出现错误:" & ex.Message, MsgBoxStyle.OkOnly, My.Application.Info.Title)
                oConnection.Dispose()
                Exit Sub
            End Try
            Dim oCommand As New SqlCommand
            oCommand.Connection = oConnection
            oCommand.CommandType = CommandType.Text
            Dim sbCommand As New System.Text.StringBuilder
            ' Closing brackets in the name and single quotes in the paths are doubled to keep them
            ' inside their delimiters, so a name like a]b becomes [a]]b]; only the name is
            ' trimmed.
            sbCommand.Append("CREATE DATABASE [").Append(databaseName.Trim.Replace("]", "]]")).Append("] ON PRIMARY ").Append(vbCrLf)
            sbCommand.Append("(FILENAME = '").Append(databaseMdf.Replace("'", "''")).Append("') ").Append(vbCrLf)
            sbCommand.Append(" LOG ON (FILENAME = '").Append(databaseLdf.Replace("'", "''")).Append("') ").Append(vbCrLf)
            sbCommand.Append(" FOR ATTACH; ").Append(vbCrLf)
            oCommand.CommandText = sbCommand.ToString
            Try
                oCommand.ExecuteNonQuery()
                MsgBox("数据库" & databaseName & "已成功附加,您可以直接连接此数据库")
            Catch ex As Exception
                MsgBox("附加数据库时出现错误" & ex.Message, MsgBoxStyle.OkOnly, My.Application.Info.Title)
            Finally
                oCommand.Dispose()
                oConnection.Dispose()
            End Try
        Finally
            ' Runs on every early Exit Sub as well, so the buttons always come back and the file
            ' form is disposed.
            setButtonEnabled(True)
            oSelectFile.Dispose()
        End Try

    End Sub

    Private Sub checkControl(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDBFile.TextChanged, txtPwd.TextChanged, txtDataSource.TextChanged, txtUser.TextChanged, chkUserInstance.CheckedChanged
        If rdoWindow.Checked Then
            txtUser.Enabled = False
            txtPwd.Enabled = False
        Else
            txtUser.Enabled = True
            txtPwd.Enabled = True
        End If
        ' Any edit to these fields makes an earlier successful test no longer count.
        m_connectionOK = False
    End Sub

    Private Sub btnOpenFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        With dlgOpenFile
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtDBFile.Text = .FileName
            End If
        End With
    End Sub

    Private Sub btnTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTest.Click
        ' Uses the same gather-then-test path that OK uses when the user agrees to a test.
        gatherConfig()
        If testConnection() Then
            MsgBox("连接数据库成功", MsgBoxStyle.OkOnly, My.Application.Info.Title)
        Else
            MsgBox("连接数据库失败", MsgBoxStyle.Exclamation, My.Application.Info.Title)
        End If
    End Sub

End Class
