' Fills an about dialog from the assembly's application info when the form loads, closes it on OK,
' and opens the target stored on the link label when that link is clicked.
Imports System.Reflection
Imports DevComponents.DotNetBar

Partial Public NotInheritable Class AboutBox
    Inherits Office2007Form

    Private Sub AboutBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' 设置对话框的标题
        Dim title As String
        ' An empty Title falls back to the assembly name, without its extension, for the window
        ' caption.
        If My.Application.Info.Title <> "" Then
            title = My.Application.Info.Title
        Else
            title = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("关于 {0}", title)
        ' 初始化对话框中显示的所有程序集信息
        Me.LabelProductName.Text = My.Application.Info.ProductName
        Me.LabelVersion.Text = String.Format("版本 {0}", My.Application.Info.Version.ToString)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = My.Application.Info.CompanyName
        Me.TextBoxDescription.Text = My.Application.Info.Description
        ' Only the first four characters of the label text become clickable, and the mailto target
        ' stored here as link data is what the click handler opens.
        Me.LinkLabel1.Links.Add(0, 4, "mailto:support@vendor.example")
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' The link's stored data is passed to Process.Start as a string, so the shell opens it
        ' with its registered handler.
        System.Diagnostics.Process.Start(Convert.ToString(e.Link.LinkData))
    End Sub
End Class
