' Lists the returns an account has available to settle an invoice payment, lets the user pick one
' or delete one, and hands the picked row's values back through public fields. On load, loadLocs
' fetches the table from the accounts service, hides its ID columns and stamps every row with the
' currency symbol given to the constructor before binding it to lv1. OK and delete both map lv1's
' selected index onto a row of dt. Each service call closes its channel on success and aborts it
' on an exception.
Option Explicit On
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports gartara
Imports pelrirex
Imports valrevio.globals1
Imports valrevio.globals5
Imports mireto.functions1
Public Class acc_inv_returnspayment_select_dlg
    Private m_Ledger As Integer
    Private m_AccountID As Integer
    Public returnValue As Decimal
    Public returnNoteNo As String
    Public returnNoteID As Integer
    Public returnTrnTypeID As Integer
    Public returnCode As String = ""
    Public returnConversionRate As Decimal
    Public returnDate As Date
    ''' <summary>
    ''' Bound to lv1 through its default view; rows are removed only by delete, which keeps view and
    ''' row indexes aligned.
    ''' </summary>
    Dim dt As DataTable = New DataTable
    Dim m_CurrencySymbol As String

    Sub New(ByVal ledger As Integer, ByVal AccountID As Integer, ByVal CurrencySymbol As String)
        InitializeComponent()
        m_Ledger = ledger
        m_AccountID = AccountID
        m_CurrencySymbol = CurrencySymbol
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        loadLocs()
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dt, True), True)
    End Sub

    Private Sub lv1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Marks the routed event handled so the selection change does not bubble to parent
        ' elements.
        e.Handled = True
    End Sub

    Private Sub loadLocs()
        Dim scSQLA As IAccountsJ = Nothing
        Try
            scSQLA = ChannelFactoryAJ.CreateChannel
            ' Copy gives the dialog its own table, so the column changes below apply only to it.
            dt = scSQLA.rjLoadAvailableReturnsForInvoicePayment(m_AccountID, m_Ledger, My.Settings.UserID, m_UserS).Copy
            CType(scSQLA, Channels.IChannel).Close()
            ' Hidden mapping keeps the columns and their values in the table, so btnOK_Click and
            ' the delete call can still read TransactionID and TrnTypeID.
            dt.Columns("TransactionID").ColumnMapping = MappingType.Hidden
            dt.Columns("TrnTypeID").ColumnMapping = MappingType.Hidden
            ' The column is added only if the server table lacks it; either way every row is then
            ' set to m_CurrencySymbol.
            If Not dt.Columns.Contains("CurrencySymbol") Then
                dt.Columns.Add("CurrencySymbol", GetType(String))
            End If
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i)("CurrencySymbol") = m_CurrencySymbol
            Next
            dt.Columns("CurrencySymbol").ColumnMapping = MappingType.Hidden
            ' Commits the symbol writes so every row starts in the Unchanged state.
            dt.AcceptChanges()
            lv1.ItemsSource = dt.DefaultView
            lblCaptionText.Text = Strings1.RecordsFound(lv1.Items.Count)
            Title = "Available Payments"
        Catch ex As Exception
            If scSQLA IsNot Nothing Then CType(scSQLA, Channels.IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' With no selection a message is shown and the dialog stays open; otherwise each return field
    ''' is read from the selected row, e.g. a Value cell of 120.50 becomes returnValue 120.50.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If lv1.SelectedIndex >= 0 Then
            returnTrnTypeID = dt.Rows(lv1.SelectedIndex).Item("TrnTypeID")
            returnValue = dt.Rows(lv1.SelectedIndex).Item("Value")
            returnNoteNo = dt.Rows(lv1.SelectedIndex).Item("Reference")
            returnNoteID = dt.Rows(lv1.SelectedIndex).Item("TransactionID")
            returnDate = dt.Rows(lv1.SelectedIndex).Item("Date")
            returnCode = dt.Rows(lv1.SelectedIndex).Item("Type")
            returnConversionRate = dt.Rows(lv1.SelectedIndex).Item("ConversionRate")
        Else
            System.Windows.MessageBox.Show("No record selected", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Me.DialogResult = True
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' The clicked button lives inside a list row, so that row's container is found and selected
    ''' first, making lv1.SelectedIndex point at the clicked row rather than an earlier selection.
    ''' If no container is found the existing selection is used.
    ''' </summary>
    Private Sub Click_DeleteRecord(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim b As Button = CType(e.Source, Button)
        Dim item As ListViewItem = TryCast(ItemsControl.ContainerFromElement(lv1, b), ListViewItem)
        If item IsNot Nothing Then
            item.IsSelected = True
        End If
        Dim rowNo As Integer = lv1.SelectedIndex
        If rowNo < 0 Then Exit Sub
        Dim scSQLA As IAccountsJ = ChannelFactoryAJ.CreateChannel
        Dim success As Integer
        Try
            success = scSQLA.rjLoadAvailableReturnsRecordUpdate(dt.Rows(lv1.SelectedIndex).Item("TransactionID"), m_Ledger, "delete", My.Settings.UserID, m_UserS)
            CType(scSQLA, Channels.IChannel).Close()
        Catch ex As Exception
            CType(scSQLA, Channels.IChannel).Abort()
            lblCaptionText.Text = StringsE.TrnFailedAtServer
            ErrorLog.WriteMsg(StringsE.UnableToDelete(Title), ex, False)
            Exit Sub
        End Try
        ' Only 99 counts as success; any other value, including 0, leaves the row in place.
        If success = 99 Then
            ' Delete marks the row and AcceptChanges then removes it from dt, which drops it from
            ' the bound view.
            dt.Rows(rowNo).Delete()
            dt.AcceptChanges()
            lblCaptionText.Text = Strings1.RecordUpdated
        Else
            lblCaptionText.Text = StringsE.TrnFailedAtServer
            Exit Sub
        End If
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        writeKeys()
    End Sub
    Private Sub writeKeys()
        Try
        Catch ex As Exception

        End Try
    End Sub

End Class
