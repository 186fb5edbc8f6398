' Lets the user view and edit the database server's IP address and port, which are kept in
' application settings. On load the form centres itself on the primary screen. When settings mark
' this machine as the server, it detects the host name and IP, locks the fields, hides OK and
' Cancel, and shows the multi-user check box. Fields are then filled from settings, so freshly
' detected values are what appear.
Option Compare Text

Imports System.Drawing
Imports System.Net
Imports System.Windows.Forms


Public Class frmDatabaseServerSetUp1

    Private Sub CloseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseToolStripMenuItem.Click
        ' Copies the edits into settings without calling Save, unlike OK.
        My.Settings.ipAddress = Me.txtIP.Text
        My.Settings.Port = CInt(Me.txtPort.Text)

        Me.Close()
    End Sub


    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        System.Windows.Application.Current.Shutdown()

    End Sub

    Private Sub frmAdmin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' For example, a 1920-pixel-wide screen and a 400-pixel form give Left = 760.
        Me.Left = CInt((Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2)
        Me.chkIsMultiUser.Visible = False
        If My.Settings.isServer = True Then

            Me.chkIsMultiUser.Visible = True
            Me.Text = "Server Settings"
            ' Must run before the fields are filled below, because it writes the detected host
            ' name and IP into settings first.
            getHostDetailsServer()
            Me.txtPort.ReadOnly = True
            Me.txtHostName.ReadOnly = True
            Me.txtIP.ReadOnly = True
            Me.txtIP.BackColor = Color.AntiqueWhite
            Me.txtHostName.BackColor = Color.AntiqueWhite
            Me.txtPort.BackColor = Color.AntiqueWhite
            Me.cmdOK.Visible = False
            Me.cmdCancel.Visible = False
        End If
        Me.txtHostName.Text = My.Settings.hostName
        Me.txtIP.Text = My.Settings.ipAddress
        Me.txtPort.Text = CStr(My.Settings.Port)
        toolTips()


    End Sub


    Private Sub getHostDetailsServer()
        Try

            Me.chkIsMultiUser.Checked = My.Settings.isMultiUser
            My.Settings.hostName = Dns.GetHostName

            Me.txtIP.Text = settings.IPHostAddress()

            My.Settings.ipAddress = Me.txtIP.Text
        Catch ex As Exception
            Dim msg As String = Me.Text & " , Error  - unable to get server host details  "
            ' The error is logged and loading continues with whatever settings already held.
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub toolTips()
        'initialise tooltip control message
        Dim ToolTip1 As New ToolTip

        ''Enabling the tooltip control
        ToolTip1.ShowAlways = True
        '' ''Setting up the delays
        ToolTip1.AutoPopDelay = 5000
        ToolTip1.InitialDelay = 500


        ' Tips are attached to the labels, not the text boxes.
        ToolTip1.SetToolTip(Me.Label2, "Enter internal IP address")
        ToolTip1.SetToolTip(Me.Label1, "Enter server port no ")


    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        my.settings.ipAddress = Me.txtIP.Text
        my.settings.Port = CInt(Me.txtPort.Text)

        My.Settings.Save()
        ' Setting DialogResult closes a modally shown form and reports OK to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()

    End Sub

    Private Sub chkIsMultiUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIsMultiUser.Click
        'if there is change in state of multi user/single user, then shut down app to force the change to get saved.
        If Me.chkIsMultiUser.Checked <> My.Settings.isMultiUser Then
            My.Settings.isMultiUser = Me.chkIsMultiUser.Checked
            My.Settings.Save()
            MessageBox.Show("Re-start application to change mode")
            My.Application.Shutdown()
        End If

    End Sub
End Class
