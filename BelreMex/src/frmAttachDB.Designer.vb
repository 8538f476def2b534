<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmAttachDB
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmAttachDB))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDBFile = New System.Windows.Forms.TextBox()
        Me.txtLogFile = New System.Windows.Forms.TextBox()
        Me.fileDB = New System.Windows.Forms.OpenFileDialog()
        Me.fileLog = New System.Windows.Forms.OpenFileDialog()
        Me.btnDB = New System.Windows.Forms.Button()
        Me.btnLog = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        'btnOK
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.Name = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        'btnCancel
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        'Label1
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        'Label2
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        'txtDBFile
        resources.ApplyResources(Me.txtDBFile, "txtDBFile")
        Me.txtDBFile.Name = "txtDBFile"
        Me.txtDBFile.ReadOnly = True
        'txtLogFile
        resources.ApplyResources(Me.txtLogFile, "txtLogFile")
        Me.txtLogFile.Name = "txtLogFile"
        Me.txtLogFile.ReadOnly = True
        'fileDB
        Me.fileDB.DefaultExt = "mdf"
        Me.fileDB.FileName = "PCMax.Net.mdf"
        resources.ApplyResources(Me.fileDB, "fileDB")
        'fileLog
        Me.fileLog.DefaultExt = "ldf"
        Me.fileLog.FileName = "PCMax.net_log.ldf"
        resources.ApplyResources(Me.fileLog, "fileLog")
        'btnDB
        resources.ApplyResources(Me.btnDB, "btnDB")
        Me.btnDB.Name = "btnDB"
        Me.btnDB.UseVisualStyleBackColor = True
        'btnLog
        resources.ApplyResources(Me.btnLog, "btnLog")
        Me.btnLog.Name = "btnLog"
        Me.btnLog.UseVisualStyleBackColor = True
        'FrmAttachDB
        Me.AcceptButton = Me.btnOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.btnLog)
        Me.Controls.Add(Me.btnDB)
        Me.Controls.Add(Me.txtLogFile)
        Me.Controls.Add(Me.txtDBFile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmAttachDB"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDBFile As System.Windows.Forms.TextBox
    Friend WithEvents txtLogFile As System.Windows.Forms.TextBox
    Friend WithEvents fileDB As System.Windows.Forms.OpenFileDialog
    Friend WithEvents fileLog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnDB As System.Windows.Forms.Button
    Friend WithEvents btnLog As System.Windows.Forms.Button
End Class
