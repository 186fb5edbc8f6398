' Dialog that shows the database settings from settingsDL and writes them back when it closes.
' Loading fills the fields and clears Cancel. Either button closes the window, and the Unloaded
' handler then stores the edits unless Cancel was set.
Option Compare Text

Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports DataLayerStore

Partial Public Class database_server
    Inherits Window

    Public Cancel As Boolean
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Cleared on each load so that an earlier cancel does not stop this session's edits from
        ' being saved.
        Cancel = False

        Dim DBType As String = settingsDL.dbType()
        cmbDBType.Text = settingsDL.dbType()
        txtServerName.Text = settingsDL.dbServerName()
        txtCurrentDB.Text = settingsDL.CurrentDB()
        cmbErrorMsg1.Text = Convert.ToString(settingsDL.showErrorMsgBox())

        cmbDBType.IsEnabled = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        My.Settings.Save()
        DialogResult = True
    End Sub

    Private Sub cmbDBType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Cancel = True
        ' Cancel also closes with DialogResult True, so callers must read Cancel to tell the two
        ' buttons apart.
        DialogResult = True
    End Sub

    Private Sub cmbErrorMsg_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Runs on every close; edits are stored unless Cancel was pressed.
        If Not Cancel Then saveIndexes()
    End Sub


    Private Sub saveIndexes()
        settingsDL.writedbType(cmbDBType.Text)
        settingsDL.writeCurrentDB(txtCurrentDB.Text)
        settingsDL.writeDbSrvName(txtServerName.Text)
        settingsDL.writeshowErrorMsgBox(Convert.ToBoolean(cmbErrorMsg1.Text))
        My.Settings.Save()
    End Sub
End Class
