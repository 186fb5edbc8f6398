' A dialog where the user picks one of four choices, and the worksheet name is kept per user in
' the registry under a key named after the dialog. The name is read into the text box when the
' dialog loads and saved when it unloads. Each choice closes the dialog with DialogResult True,
' but the fourth first requires a non-empty worksheet name. btnOK closes it with False.
Option Compare Text
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Public Class inv_import_stock_select
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        Dim eK As RegistryKey
        eK = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        ' If there is no stored key yet, the text box keeps its design-time text.
        If eK Is Nothing Then

        Else
            ' A missing "worksheet" value reads as "" through the default argument.
            txtWorkSheetName.Text = CStr(eK.GetValue("worksheet", ""))
            eK.Close()
        End If
    End Sub

    Private Function validateWorkSheetName() As Boolean
        If txtWorkSheetName.Text = "" Then
            MessageBox.Show("Worksheet name must be specified", "Excel Import", MessageBoxButton.OK, MessageBoxImage.Information)
            ' The yellow background and tooltip mark the field; the next passing check resets
            ' both.
            txtWorkSheetName.Background = Media.Brushes.Yellow
            txtWorkSheetName.ToolTip = "Worksheet name must be specified"
            Return False
        End If
        txtWorkSheetName.Background = Media.Brushes.White
        txtWorkSheetName.ToolTip = ""
        Return True
    End Function

    Private Sub chk1_click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
    Sub remove2Rows()
        ' Rows 2 and 3 are replaced with zero-height rows, which hides their content while later
        ' row indices stay the same. The grid must have at least four rows.
        dg1.RowDefinitions.RemoveRange(2, 2)
        Dim rowdef As New RowDefinition With {.Height = New GridLength(0, GridUnitType.Pixel)}
        dg1.RowDefinitions.Insert(2, rowdef)
        rowdef = New RowDefinition With {.Height = New GridLength(0, GridUnitType.Pixel)}
        dg1.RowDefinitions.Insert(3, rowdef)
    End Sub
    Private Sub chk2_click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
    Private Sub chk3_click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub
    Private Sub chk4_click(sender As Object, e As RoutedEventArgs)
        If Not validateWorkSheetName() Then
            ' Unchecking keeps the box from showing as selected while the dialog stays open.
            chk4.IsChecked = False
        Else
            Me.DialogResult = True
        End If
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        saveKeys()
    End Sub
    Private Sub saveKeys()
        Try
            Dim key As RegistryKey
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If Not key Is Nothing Then
                key.SetValue("worksheet", txtWorkSheetName.Text)
                key.Close()
            Else
                ' With no existing key, the path Software\Beltevex\<Name> is created step by step.
                ' Any registry error is swallowed, so unloading still completes.
                Dim softwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim xSoftware = softwareKey.CreateSubKey("Beltevex")
                Dim software = xSoftware.CreateSubKey(Me.Name)
                software.SetValue("worksheet", txtWorkSheetName.Text)
                software.Close()
                xSoftware.Close()
                softwareKey.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
