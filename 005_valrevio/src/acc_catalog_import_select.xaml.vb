' Offers four import choices in a dialog and remembers the worksheet name between uses. The name
' is read from a per-dialog registry key on load, and saveKeys writes it back on unload. Three
' check handlers close with a true result at once; the fourth first requires a worksheet name.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports pelrirex.Strings1
Imports System.Data
Imports mireto.ErrorLog

Partial Public Class acc_catalog_import_select
    ''' <summary>
    ''' A missing key leaves the text box as set in markup, and a missing value yields an empty
    ''' name.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim key As Microsoft.Win32.RegistryKey
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If Not key Is Nothing Then
            txtWorkSheetName.Text = key.GetValue("worksheet", "")
            key.Close()
        End If

    End Sub




    ''' <summary>
    ''' Shows the message and marks the box yellow with a tooltip when it is empty; once a name is
    ''' present it clears both, so an earlier warning does not linger.
    ''' </summary>
    Private Function validateWorkSheetName() As Boolean
        If txtWorkSheetName.Text = "" Then
            Dim rtn = MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButton.OK, MessageBoxImage.Information)
            txtWorkSheetName.Background = Brushes.Yellow
            txtWorkSheetName.ToolTip = "Worksheet name must be specified"
            Return False
        Else
            txtWorkSheetName.Background = Brushes.White
            txtWorkSheetName.ToolTip = ""
            Return True
        End If
    End Function
    Private Sub chk1_click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub

    ''' <summary>
    ''' An Auto height ignores the 0 value, so these rows size to their content rather than hiding.
    ''' </summary>
    Public Sub collapse2Rows()
        dg1.RowDefinitions.Item(2).Height = New GridLength(0, GridUnitType.Auto)
        dg1.RowDefinitions.Item(4).Height = New GridLength(0, GridUnitType.Auto)
    End Sub

    ''' <summary>
    ''' Every later row definition shifts down by one, so collapse2Rows called afterwards touches
    ''' different rows.
    ''' </summary>
    Public Sub removeRowsForStockOrderImport()
        dg1.RowDefinitions.RemoveAt(3)
    End Sub

    Private Sub chk2_click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub

    Private Sub chk3_click(sender As Object, e As RoutedEventArgs)

        DialogResult = True
    End Sub


    Private Sub chk4_click(sender As Object, e As RoutedEventArgs)
        If validateWorkSheetName() = False Then
            ' Unticks the box so a failed attempt leaves the dialog open with nothing chosen.
            chk4.IsChecked = False
        Else
            DialogResult = True
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Closes with a false result, so only the check-box handlers give a true one.
        DialogResult = False
    End Sub
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveKeys()
    End Sub
    ''' <summary>
    ''' Creates Software\Beltevex\&lt;Name&gt; under the current user when it is missing; any
    ''' registry failure is swallowed during unload.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not key Is Nothing Then
                key.SetValue("worksheet", txtWorkSheetName.Text)
                key.Close()
            Else
                Dim Key1 As Microsoft.Win32.RegistryKey
                Dim Key2 As Microsoft.Win32.RegistryKey
                Dim Key3 As Microsoft.Win32.RegistryKey
                Key3 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Key2 = Key3.CreateSubKey("Beltevex")
                Key1 = Key2.CreateSubKey(Me.Name)

                Key1.SetValue("worksheet", txtWorkSheetName.Text)
                Key1.Close()
                Key2.Close()
                Key3.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
