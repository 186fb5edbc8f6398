''' <summary>
''' Fills the About window's title and labels from the application's assembly info when it loads,
''' centres it on the primary screen, and opens the link label's text as a web address when clicked.
''' </summary>
Public Class frmAbout

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'ProjectName
        Me.Text = "About " & My.Application.Info.Title.ToString
        ' Centres the form on the primary screen. The Double from / is rounded back to Integer on
        ' assignment.
        Me.Left = (Forms.Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
        Me.Top = (Forms.Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2
        Me.lblProduct.Text = "Product: " & My.Application.Info.Description.ToString & "  v: " & My.Application.Info.Version.ToString

        Me.lblCompany.Text = "Manufacturer:  " & My.Application.Info.CompanyName.ToString

        Me.lblCopyRight.Text = My.Application.Info.Copyright.ToString
    End Sub


    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim sPath As String
        sPath = "http://" & Me.LinkLabel1.Text
        Me.LinkLabel1.LinkVisited = True
        Try
            ' Any exception from launching the address is swallowed, so nothing is shown if it
            ' cannot open.
            System.Diagnostics.Process.Start(sPath)
        Catch : End Try

    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

End Class
