' Dialog that offers four choices as checkboxes, each of which closes the dialog with a true
' result, while the OK button closes it with false. The fourth choice needs a worksheet name
' first. The worksheet name is remembered per window under the current user's registry: it is read
' when the page loads and written back when it unloads, and the key path is created if it is
' absent.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32

Public Class cu_admin_import_record_select_dlg


    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' When the key does not exist yet, for example on first use, the text box keeps the text
        ' it started with.
        Dim regScrnRoot As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If Not regScrnRoot Is Nothing Then
            txtWorkSheetName.Text = regScrnRoot.GetValue("worksheet", "")
            regScrnRoot.Close()
        Else
            Return
        End If
    End Sub
    Private Function validateWorkSheetName() As Boolean
        If txtWorkSheetName.Text = "" Then
            MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButton.OK, MessageBoxImage.Information)
            txtWorkSheetName.Background = Brushes.Yellow
            txtWorkSheetName.ToolTip = "Worksheet name must be specified"
            Return False
        Else
            txtWorkSheetName.Background = Brushes.White
            txtWorkSheetName.ToolTip = ""
            Return True
        End If
    End Function
    Public Sub remove2Rows()
        ' Swaps row 4 for a zero-height row, which hides its content while the indexes of later
        ' rows stay the same; the grid needs at least five rows.
        dg1.RowDefinitions.RemoveAt(4)
        Dim row As New RowDefinition
        row.Height = New GridLength(0, GridUnitType.Pixel)
        dg1.RowDefinitions.Insert(4, row)
    End Sub

    Private Sub chk1_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
           Me.DialogResult = True
    End Sub

    Private Sub chk2_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = True

    End Sub
    Private Sub chk3_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = True

    End Sub

    Private Sub chk4_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If validateWorkSheetName() = False Then
            ' Unchecks the box so it does not look selected while the dialog stays open for a
            ' name.
            chk4.IsChecked = False
            Return
        End If
        Me.DialogResult = True
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' OK means leaving without a choice, so the dialog closes with a false result.
        Me.DialogResult = False
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        saveKeys()
    End Sub
    Private Sub saveKeys()
        ' Any registry error is swallowed, so unloading never throws from here and the name is
        ' simply not saved.
        Try
            Dim regScrnRoot As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not regScrnRoot Is Nothing Then
                regScrnRoot.SetValue("worksheet", txtWorkSheetName.Text)
                regScrnRoot.Close()
            Else
                ' The Software, vendor and window subkeys are opened or created in turn;
                ' CreateSubKey opens a subkey that already exists.
                Dim regRoot As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim SchRoot As RegistryKey = regRoot.CreateSubKey("Beltevex")
                Dim PgRoot As RegistryKey = SchRoot.CreateSubKey(Me.Name)
                PgRoot.SetValue("worksheet", txtWorkSheetName.Text)
                PgRoot.Close()
                SchRoot.Close()
                regRoot.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
