' Lets the user pick a database data file (.mdf) and its log file (.ldf) for attaching. Choosing
' either file fills its text box and, if the other box is still empty, derives the partner path by
' naming convention and fills it only when that file exists; otherwise a message asks for a manual
' choice. OK is enabled only while both boxes hold text, and OK or Cancel sets the dialog result
' for the caller.
Imports System.IO

Public Class FrmAttachDB

    ''' <summary>
    ''' 确定按钮事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Setting DialogResult on a form shown with ShowDialog closes it and hands this value back
        ' to the caller.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' 取消按钮事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' 增加数据库文件按钮事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDB.Click
        If fileDB.ShowDialog() = DialogResult.OK Then
            'fileDB.FileName格式: RalteRia.Net_20160720.mdf
            Dim fileDBName As String = fileDB.FileName
            txtDBFile.Text = fileDBName

            '自动匹配LOG文件
            If String.IsNullOrEmpty(txtLogFile.Text) = True Then
                Dim fileLogName As String = String.Empty

                ' The suffix check ignores case, so ".MDF" also matches.
                If fileDBName.EndsWith(".mdf", True, Nothing) Then
                    ' For example, "X_20160720.mdf" loses its 4-character ".mdf" and becomes
                    ' "X_20160720_log.ldf".
                    fileLogName = fileDBName.Substring(0, fileDBName.Length - 4) + "_log.ldf"
                    If File.Exists(fileLogName) = True Then
                        txtLogFile.Text = fileLogName
                        ' Leaving here skips the message below, which appears only when the name
                        ' lacks the suffix or the derived file is missing.
                        Exit Sub
                    End If
                End If

                MsgBox("日志文件无法自动匹配,请手工选择日志文件!", , My.Application.Info.Title)
            End If
        End If

    End Sub

    Private Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        If fileLog.ShowDialog() = DialogResult.OK Then
            'log格式: RalteRia.Net_20160720_log.ldf
            Dim fileLogName As String = fileLog.FileName
            txtLogFile.Text = fileLogName

            '自动匹配DB文件
            If String.IsNullOrEmpty(txtDBFile.Text) = True Then
                Dim fileDBName As String = String.Empty

                If fileLogName.EndsWith("_log.ldf", True, Nothing) Then
                    ' Removes the 8-character "_log.ldf" suffix, so "X_20160720_log.ldf" becomes
                    ' "X_20160720.mdf".
                    fileDBName = fileLogName.Substring(0, fileLogName.Length - 8) + ".mdf"
                    If File.Exists(fileDBName) = True Then
                        txtDBFile.Text = fileDBName
                        Exit Sub
                    End If
                End If

                MsgBox("数据文件无法自动匹配,请手工选择数据文件!", , My.Application.Info.Title)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 检查控件状态
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub checkControl(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDBFile.TextChanged, txtLogFile.TextChanged
        ' Both TextChanged events run this, including the programmatic fills above, so OK tracks
        ' every change.
        If (txtDBFile.Text.Length > 0 And txtLogFile.Text.Length > 0) Then
            btnOK.Enabled = True
            Exit Sub
        Else
            btnOK.Enabled = False
        End If
    End Sub

    Private Sub FrmAttachDB_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both file dialogs open in the Database subfolder of the application directory.
        fileDB.InitialDirectory = My.Application.Info.DirectoryPath + "\Database"
        fileLog.InitialDirectory = My.Application.Info.DirectoryPath + "\Database"
    End Sub
End Class
