' Offers import choices through checkboxes and keeps the worksheet name per user under
' HKCU\SOFTWARE\Beltevex\<window Name>. The name is read on load and saved on unload by saveKeys.
' chk1 and chk2 close the dialog with True directly. chk4 needs a non-empty name first. btnOK
' closes it with False.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32

Public Class import_items_select_dlg

    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim appkey As RegistryKey = _
               Registry.CurrentUser.OpenSubKey(String.Concat("SOFTWARE\Beltevex\", Me.Name), True)
        If appkey IsNot Nothing Then
            ' GetValue falls back to "" when no value was stored yet.
            Me.txtWorkSheetName.Text = appkey.GetValue("worksheet", "")
            appkey.Close()
        End If

    End Sub

    Private Function validateWorkSheetName() As Boolean
        ' Only an empty string is rejected; whitespace counts as a name.
        If txtWorkSheetName.Text = "" Then
            MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButton.OK, MessageBoxImage.Information)
            txtWorkSheetName.Background = Brushes.Yellow
            txtWorkSheetName.ToolTip = "Worksheet name must be specified"
            Return False
        End If
        txtWorkSheetName.Background = Brushes.White
        txtWorkSheetName.ToolTip = ""
        Return True
    End Function

    Private Sub chk1_click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = True
    End Sub

    Private Sub chk2_click(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Like chk1, this accepts the dialog without touching the worksheet name.
        Me.DialogResult = True

    End Sub

    Private Sub chk4_click(sender As Object, e As System.Windows.RoutedEventArgs)

        If Not (validateWorkSheetName()) Then
            ' Leaves the checkbox unticked and the dialog open so the user can type a name and
            ' retry.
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

        ' Saving on unload stores whatever is in the box, whether or not it passed validation.
        Me.saveKeys()

    End Sub

    Private Sub saveKeys()
          
        ' Errors while saving are caught and ignored so closing the dialog is never blocked.
        Try

            Dim appkey As RegistryKey = _
              Registry.CurrentUser.OpenSubKey(String.Concat("SOFTWARE\Beltevex\", Me.Name), True)
            ' When the key already exists the value is overwritten and the method returns before
            ' any key creation.
            If appkey IsNot Nothing Then
                appkey.SetValue("worksheet", Me.txtWorkSheetName.Text)
                appkey.Close()
                Return
            End If

            ' Reached only when the key is missing. CreateSubKey also opens an existing Beltevex
            ' key.
            Dim hkcu As RegistryKey

            hkcu = Registry.CurrentUser.OpenSubKey("Software", True)
            ' The nested Using blocks dispose every opened key even when SetValue throws.
            Using hkcu

            'create the key or open it if it exists
            Using newkey1 As RegistryKey = hkcu.CreateSubKey("Beltevex")

            ' The subkey is named after the window's Name, giving each dialog its own stored
            ' value.
            Using newkey2 As RegistryKey = newkey1.CreateSubKey(Me.Name)

            newkey2.SetValue("worksheet", Me.txtWorkSheetName.Text)

            ' Closing here and disposing again at End Using is harmless for a RegistryKey.
            newkey2.Close()
            End Using
            End Using
            End Using
        Catch ex As Exception

        End Try

        End Sub

End Class
