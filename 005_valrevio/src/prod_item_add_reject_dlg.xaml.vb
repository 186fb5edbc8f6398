' Dialog that collects a reject quantity and a reject code for a job, given the job number and
' order quantity when it is built. On load it fills the code list and then restores the last
' selected index from a per-window key under the current user's SOFTWARE registry key. On unload
' it writes the current index back, so the choice carries over between openings on the same PC. OK
' closes the dialog only after validation passes, and the public Cancel flag is False after OK and
' True after Cancel.
Imports mireto
Imports Microsoft.Win32
Imports System.Windows.Media

Partial Public Class prod_item_add_reject_dlg
    Public Cancel As Boolean = True
    Private m_jobNo As String
    Private m_RejectCodeID As Integer
    Private m_OrderQty As Integer
    Public Sub New(jobNo As String, OrderQty As Integer)
        InitializeComponent()

        m_jobNo = jobNo
        m_OrderQty = OrderQty  
    End Sub


    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        loadRejectCodes()
        ' Codes are loaded first so that the restored index points at an existing item. The value
        ' is stored as a string, CInt turns it back into an index, and a missing value falls back
        ' to 0, the first code.
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
        If key IsNot Nothing Then
            cmbReject.SelectedIndex = CInt(key.GetValue("code", 0))
            key.Close()
        End If

        Cancel = False
        txtJobNo.Text = m_jobNo
        txtOrderQty.Text = " of " + m_OrderQty.ToString
        txtRejectQty.Focus()
    End Sub
    Private Sub loadRejectCodes()
        Try
            cmbReject.SelectedValuePath = "CodeID"
            cmbReject.ItemsSource = ProductionRejectsCode().DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title, "Reject Codes"), ex, False)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If validateRejectQty() = False Then Exit Sub
        Cancel = False
        Me.DialogResult = True
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Cancel = True
        Me.DialogResult = False
    End Sub

    Private Sub txtRejectQty_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        e.Handled = True
    End Sub
    Private Function validateRejectQty() As Boolean

        ' Backgrounds are reset to white on every attempt, so only the field that fails this time
        ' stays yellow. The checks stop at the first failure.
        txtRejectQty.Background = Brushes.White
        cmbReject.Background = Brushes.White

        If isWholeNumber.valid(txtRejectQty.Text) = False Then
            txtRejectQty.ToolTip = ("Enter a whole number. e.g.(1,2,3..)")
            txtRejectQty.Background = Brushes.Yellow
            Return False
        End If

        ' This runs only after the whole-number check, so CInt does not meet a badly formatted
        ' string here. For example, with an order quantity of 50, a reject of 60 is refused and a
        ' reject of 50 is accepted.
        If CInt(txtRejectQty.Text) > m_OrderQty Then
            txtRejectQty.ToolTip = "Reject qty too large"
            txtRejectQty.Background = Brushes.Yellow
            Return False
        End If

        If cmbReject.SelectedIndex < 0 Then
            cmbReject.ToolTip = "Reject code must be selected"
            cmbReject.Background = Brushes.Yellow
            Return False
        End If

        Return True

    End Function

    Private Sub cmbReject_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            'store current selections for next time on this PC             
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" + Me.Name, True)
            If key IsNot Nothing Then
                ' SelectedIndex is saved even when it is -1, and that value then restores as no
                ' selection.
                key.SetValue("code", cmbReject.SelectedIndex.ToString)
                key.Close()
            Else
                ' On the first save, creates Software\Beltevex\<window Name> under the current
                ' user.
                Dim CUkey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim CompanyKey As RegistryKey = CUkey.CreateSubKey("Beltevex")
                Dim ApplicationKey As RegistryKey = CompanyKey.CreateSubKey(Me.Name)
                
                ApplicationKey.SetValue("code", cmbReject.SelectedIndex.ToString)
                ApplicationKey.Close()
                CompanyKey.Close()
                CUkey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub


End Class
