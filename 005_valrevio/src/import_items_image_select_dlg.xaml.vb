' Lets the user pick an import option and remembers the worksheet name per user in
' HKCU\SOFTWARE\Beltevex\<window Name>. Page_Loaded fills the text box from that key, and
' Page_UnLoaded writes it back through saveKeys, creating the key on the first save. chk1 closes
' the dialog with True at once. chk4 does so only once validateWorkSheetName accepts the name.
' btnOK closes it with False.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32

Public Class import_items_image_select_dlg

    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim appkey As RegistryKey = _
               Registry.CurrentUser.OpenSubKey(String.Concat("SOFTWARE\Beltevex\", Me.Name), True)
        If appkey IsNot Nothing Then
            ' A missing "worksheet" value yields the "" default, leaving the box empty. The key is
            ' opened writable although only read here.
            Me.txtWorkSheetName.Text = appkey.GetValue("worksheet", "")
            appkey.Close()
        End If

    End Sub

    Private Function validateWorkSheetName() As Boolean
        ' Only a fully empty box fails; a name of spaces passes.
        If txtWorkSheetName.Text = "" Then
            MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButton.OK, MessageBoxImage.Information)
            txtWorkSheetName.Background = Brushes.Yellow
            txtWorkSheetName.ToolTip = "Worksheet name must be specified"
            Return False
        End If
        ' Clears the yellow highlight and tooltip left by an earlier failed check.
        txtWorkSheetName.Background = Brushes.White
        txtWorkSheetName.ToolTip = ""
        Return True
    End Function

    Private Sub chk1_click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Setting DialogResult closes the window, and ShowDialog returns True without any check of
        ' the worksheet name.
        Me.DialogResult = True
    End Sub

    Private Sub chk4_click(sender As Object, e As System.Windows.RoutedEventArgs)

        If Not (validateWorkSheetName()) Then
            ' Unchecks the box so the choice does not stay marked while the dialog remains open
            ' for a name.
            chk4.IsChecked = False
            Exit Sub
        End If
        Me.DialogResult = True

    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        'required since otherwise an escape to exit triggers the dialogbox and hangs the system
        Me.DialogResult = False

    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Runs however the dialog closed, so the typed name is stored even after a failed check or
        ' a False result.
        Me.saveKeys()

    End Sub

    Private Sub saveKeys()

        ' Any registry error is swallowed, so a failed save never interrupts closing.
        Try

            Dim appkey As RegistryKey = _
              Registry.CurrentUser.OpenSubKey(String.Concat("SOFTWARE\Beltevex\", Me.Name), True)
            ' The usual case after the first save: overwrite the value and stop.
            If appkey IsNot Nothing Then
                appkey.SetValue("worksheet", Me.txtWorkSheetName.Text)
                appkey.Close()
                Return
            End If

            ' First save: CreateSubKey opens Beltevex if it already exists and creates only the
            ' missing level.
            Dim hkcu As RegistryKey

            hkcu = Registry.CurrentUser.OpenSubKey("Software", True)

            'create the key or open it if it exists
            Dim newkey1 As RegistryKey = hkcu.CreateSubKey("Beltevex")

            ' The subkey takes the window's Name, so dialogs sharing a Name share one stored
            ' worksheet.
            Dim newkey2 As RegistryKey = newkey1.CreateSubKey(Me.Name)

            newkey2.SetValue("worksheet", Me.txtWorkSheetName.Text)

            ' Keys are closed in reverse order of opening.
            newkey2.Close()
            newkey1.Close()
            hkcu.Close()

        Catch ex As Exception

        End Try

    End Sub

End Class
