' Lists general ledger accounts of one account type and returns the one the user picks. On load it
' takes the cached account index and type list, restores the last chosen type from a registry key
' named after the window title, then builds dtFil, the display table bound to the list view.
' Changing the type rebuilds dtFil, and OK returns the selected row through rtnAccountID and
' rtnAccountName. In payments and receipts mode only two types are offered, the title changes, and
' the chosen type is not saved.
Option Compare Text
Imports System.Windows
Imports System.Windows.Input
Imports pelrirex.Strings1
Imports pelrirex.StringsE
Imports System.Data
Imports mireto.ErrorLog
Imports System.Windows.Controls


Public Class AccountSelectDialog
    Private dtGLIndex As New DataTable
    Private dtFil As New DataTable
    Private dtTypes As New DataTable
    ''' <summary>
    ''' Gate for filIndex: 0 while the type combo is being filled and positioned, whose selection
    ''' changes would otherwise rebuild the list early, and 1 once loading is done.
    ''' </summary>
    Private lf As Integer
    Public rtnAccountID As Integer
    Public rtnAccountName As String
    Private m_SelectType As Integer
    Private m_PaymentsReceiptsMode As Boolean = False
    Public Sub New(ByVal SelectType As Integer, PaymentsReceiptsMode As Boolean)
        InitializeComponent()
        m_SelectType = SelectType
        m_PaymentsReceiptsMode = PaymentsReceiptsMode
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            lf = 0
            tableSchemas()
            If dtGLIndex.Rows.Count = 0 Then
                loadIndex()
            End If
            loadTypeandCurrency()
            setAttributes()
            Try
                Dim key As Microsoft.Win32.RegistryKey
                ' Read under the markup title, before payments mode renames the window; in that
                ' mode the restored value is then replaced by 0.
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Title, True)
                If Not key Is Nothing Then
                    Try
                        ' Page_UnLoaded stores the index as text, so it is parsed back here; a
                        ' missing value selects the first type.
                        cmbType.SelectedIndex = Convert.ToInt32(key.GetValue("Position", 0))
                    Finally
                        key.Close()
                    End Try
                End If
            Catch ex As Exception
            End Try

            If m_PaymentsReceiptsMode = True Then
                Me.Title = "Bank Payments and Receipts"
                Me.cmbType.SelectedIndex = 0
            End If
            ' Filtering is enabled only now, so the list is built once with the final combo
            ' position.
            lf = 1
            filIndex()
        Catch ex As Exception
            WriteMsg(UnableToLoad(Me.Title), ex, False)
        End Try
    End Sub

    Private Sub setAttributes()
        Try

        Catch ex As Exception
            Dim msg As String
            msg = Me.Title & ",  Error - unable to modify attributes"
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub tableSchemas()
        dtFil.Columns.Add("AccountNo", GetType(Int32))
        dtFil.Columns.Add("Name", GetType(String))
        dtFil.Columns.Add("Balance", GetType(String))
        dtFil.Columns.Add("BalanceValue", GetType(Decimal))
    End Sub

    Private Function loadIndex() As Boolean
        Try
            Me.Cursor = Cursors.Wait
            dtGLIndex = AttributeCache.GLAccountIndex
            Me.Cursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            WriteMsg(UnableToLoad(Me.Title), ex, False)
            Return False
        End Try
    End Function

    Private Sub loadTypeandCurrency()
        Try
            If m_PaymentsReceiptsMode Then
                ' Keeps only the types whose TypeID is 9 or 10, importing them into a clone so the
                ' cached table is left unchanged.
                Dim tbl = New DataTable
                tbl = AttributeCache.GLAccountTypes
                dtTypes = tbl.Clone
                For Each rw As DataRow In tbl.Rows
                    If rw("TypeID") = 9 OrElse rw("TypeID") = 10 Then
                        dtTypes.ImportRow(rw)
                    End If
                Next
            Else
                dtTypes = AttributeCache.GLAccountTypes
            End If

            cmbType.DisplayMemberPath = "TypeDesc"
            cmbType.ItemsSource = dtTypes.DefaultView

        Catch ex As Exception
            Dim msg As String
            msg = Me.Title & ",  Error - unable to read GL attributes"
            WriteMsg(msg, ex, False)
        End Try
    End Sub

    Private Sub filIndex()
        If lf = 0 Then Exit Sub
            dtFil.Clear()

            ' An index of -1, such as one restored from an empty selection, leaves dtFil with no
            ' rows.
            If cmbType.SelectedIndex >= 0 Then
                For Each aR1 As DataRow In dtGLIndex.Rows
                    ' The combo index serves directly as a row index into dtTypes, which holds
                    ' while the combo lists its unsorted default view; index 1 picks the second
                    ' type row, and every account whose AccountTypeID equals that row's TypeID is
                    ' copied.
                    If aR1("AccountTypeID") = dtTypes.Rows(cmbType.SelectedIndex)("TypeID") Then
                        Dim nrw = dtFil.NewRow
                        nrw("AccountNo") = aR1("AccountNo")
                        nrw("Name") = aR1("Name")
                        ' Balance holds the formatted text for display while BalanceValue keeps
                        ' the raw decimal.
                        nrw("Balance") = Strings2.BalanceSuffix(My.Settings.CurrencySymbol, CDec(aR1("BalanceValue")), "")
                        nrw("BalanceValue") = aR1("BalanceValue")
                        dtFil.Rows.Add(nrw)
                    End If
                Next
            End If
            dtFil.AcceptChanges()
            lv1.ItemsSource = dtFil.DefaultView
            txtCaptionText.Text = RecordsFound(dtFil.Rows.Count)

    End Sub


    Private Sub ListBox1_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marking the routed event handled stops it from bubbling up to parent elements.
        e.Handled = True
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passing True keeps the copied text on the clipboard after the application exits.
        Windows.Clipboard.SetDataObject(Strings2.TableToString(dtFil, True), True)
    End Sub

    Private Sub cmbType_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        filIndex()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The list view's index is used as a row index into dtFil, which matches while the view
        ' shows dtFil unsorted.
        Dim i As Integer = lv1.SelectedIndex
        If i >= 0 Then
            rtnAccountID = dtFil.Rows(i)("AccountNo")
            rtnAccountName = dtFil.Rows(i)("Name")
        Else
            MessageBox.Show("No record selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If
        Me.DialogResult = True
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Payments mode never saves, so it cannot overwrite the position stored for the normal
        ' list.
        If m_PaymentsReceiptsMode = True Then Exit Sub
        Try
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Title, True)
            If Not key Is Nothing Then
                ' A missing key chain is created under the current user; any failure is ignored so
                ' unloading is not interrupted.
                key.SetValue("Position", Me.cmbType.SelectedIndex.ToString)
                key.Close()
            Else
                Dim Key1 As Microsoft.Win32.RegistryKey
                Dim Key2 As Microsoft.Win32.RegistryKey
                Dim Key3 As Microsoft.Win32.RegistryKey
                Key3 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                Key2 = Key3.CreateSubKey("Beltevex")
                Key1 = Key2.CreateSubKey(Me.Title)
                Key1.SetValue("Position", Me.cmbType.SelectedIndex.ToString)
                Key1.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
