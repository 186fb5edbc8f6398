' Dialog that lets the user pick an import route: pasting records, two choices that just close
' with a True result, or a worksheet route that first requires a worksheet name. The worksheet
' name is read from a per-window registry key under the current user on load and written back on
' unload, creating the key path if needed. Pasted rows come from a nested paste dialog and are
' held in dtPaste for the caller once DialogResult is True. Callers may resize or remove grid rows
' before showing the window.
Option Compare Text
Imports System.Windows
Imports System.Windows.Media

Public Class soe_import_records_select
    Public dtPaste As New DataTable
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Opened writable; if the key does not exist yet this returns Nothing and the textbox
        ' keeps its designed text.
        Dim settingsKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If Not settingsKey Is Nothing Then
            txtWorkSheetName.Text = settingsKey.GetValue("worksheet", "")
            settingsKey.Close()
        End If
    End Sub
    Private Function validateWorkSheetName() As Boolean
        ' Option Compare Text makes this comparison case-insensitive, though that does not matter
        ' for an empty-string check.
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
    Private Sub chk1_click(sender As Object, e As RoutedEventArgs)
        Dim paste As New soe_import_records_paste
        ' Centres the paste dialog on the primary screen using its designed width and height.
        paste.Top = (SystemParameters.PrimaryScreenHeight - paste.Height) / 2
        paste.Left = (SystemParameters.PrimaryScreenWidth - paste.Width) / 2
        paste.ShowDialog()
        If paste.DialogResult = True Then
            ' DataTable.Copy takes both structure and rows, so dtPaste stays usable after the
            ' paste dialog is gone.
            dtPaste = paste.dtPaste.Copy
            DialogResult = True
        End If
    End Sub
    Public Sub collapse2Rows()
        ' Auto sizing ignores the 0 value, so these rows shrink to fit their content.
        dg1.RowDefinitions(2).Height = New GridLength(0, GridUnitType.Auto)
        dg1.RowDefinitions(4).Height = New GridLength(0, GridUnitType.Auto)
    End Sub
    Public Sub removeRowsForStockOrderImport()
        ' Removing index 3 shifts later rows down by one, so calling collapse2Rows afterwards
        ' would hit a different row 4.
        dg1.RowDefinitions.RemoveAt(3)
    End Sub
    Private Sub chk2_click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
    Private Sub chk3_click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
    Private Sub chk4_click(sender As Object, e As RoutedEventArgs)
        If Not validateWorkSheetName() Then
            ' Unchecks the box so it does not stay ticked while the dialog remains open for
            ' correction.
            chk4.IsChecked = False
            Exit Sub
        End If
        DialogResult = True
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub
    Private Sub saveKeys()
        Try
            ' Any registry error here is swallowed, so unloading never fails and the name is
            ' simply not saved.
            Dim settingsKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not settingsKey Is Nothing Then
                settingsKey.SetValue("worksheet", txtWorkSheetName.Text)
                settingsKey.Close()
            Else
                Dim subKey As Microsoft.Win32.RegistryKey
                Dim baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                ' CreateSubKey also opens the key if it already exists, so this chain builds
                ' whichever levels are missing.
                Dim subKey2 As Microsoft.Win32.RegistryKey = baseKey.CreateSubKey("Beltevex")
                subKey = subKey2.CreateSubKey(Me.Name)
                subKey.SetValue("worksheet", txtWorkSheetName.Text)
                subKey.Close()
                subKey2.Close()
                baseKey.Close()
            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
