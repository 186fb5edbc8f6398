Option Compare Text
Imports System.ServiceModel
Imports gartara
''' <summary>
''' The return fields are meaningful only after DialogResult is True.
''' </summary>
Public Class SoeVcrIndexDialog
    Public returnVcrNo As Long
    Public returnVcrUsableValue As Decimal
    Public returnVcrName As String = ""
    Public returnVcrCode As String = ""
    ''' <summary>
    ''' Filled by getJournalDB. The list shows its DefaultView, and btnOK_Click uses the list's
    ''' SelectedIndex directly as a row index, so the list must show rows in table order.
    ''' </summary>
    Private dtIndex As New DataTable
    Private m_AccountID As Integer
    Public Sub New(ByVal AccountID As Integer)

        InitializeComponent()
        ' Kept for getJournalDB, which passes it to VoucherJournalLoad to choose which vouchers
        ' are listed.
        m_AccountID = AccountID

    End Sub
    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            getJournalDB()
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex)
        End Try
    End Sub
    Private Sub getJournalDB()

        Dim glData As New serviceDataContracts.glData
        ' The from and till dates are both set to the same current moment.
        glData.fromDate = Now
        glData.tillDate = Now


        Dim channel = globals3.ChannelFactoryS.CreateChannel

        Try
            ' This replaces the whole table each time the page loads.
            dtIndex = channel.VoucherJournalLoad(glData, m_AccountID, 1, My.Settings.UserID, m_UserS)
        Catch
            ' Aborting rather than closing drops a channel that may be faulted. The rethrow lets
            ' Page_Loaded log the failure.
            DirectCast(channel, ICommunicationObject).Abort()
            Throw
        End Try

        ' If VoucherJournalLoad throws, the channel is aborted and Page_Loaded logs the exception.
        DirectCast(channel, ICommunicationObject).Close()
        ListBox1.ItemsSource = dtIndex.DefaultView
        ' Shows how many rows came back, so an empty result reads as zero records found.
        txtCaptionText.Text = pelrirex.Strings1.RecordsFound(dtIndex.Rows.Count)
    End Sub
    Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the whole table, not only the selected row.
        Clipboard.SetDataObject(Strings2.TableToString(dtIndex, True), True)
    End Sub
    Private Sub Page_UnLoaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
    End Sub
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The index is -1 when nothing is selected, which takes the else branch and keeps the
        ' dialog open.
        Dim selectedIndex As Integer = ListBox1.SelectedIndex
        If selectedIndex >= 0 Then
            ' Expired vouchers keep the dialog open, so nothing is returned.
            If dtIndex.Rows(selectedIndex).Item("EffectiveTill") < Now Then
                MessageBox.Show("Voucher expired", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            returnVcrNo = dtIndex.Rows(selectedIndex).Item("RecordID")
            ' With AccountNo above 0, the usable value is Value minus Used; Value 50 and Used 20
            ' give 30. Otherwise the full Value is usable.
            If dtIndex.Rows(selectedIndex).Item("AccountNo") > 0 Then
                returnVcrUsableValue = dtIndex.Rows(selectedIndex).Item("Value") - dtIndex.Rows(selectedIndex).Item("Used")
            Else
                returnVcrUsableValue = dtIndex.Rows(selectedIndex).Item("Value")
            End If

            returnVcrName = dtIndex.Rows(selectedIndex).Item("Description")
            returnVcrCode = dtIndex.Rows(selectedIndex).Item("Code")
        Else
            MessageBox.Show("No record selected", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Setting DialogResult closes a dialog opened with ShowDialog. The caller should read the
        ' return fields only after this line.
        DialogResult = True
    End Sub
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The return fields keep their previous values, which are the defaults unless an earlier
        ' OK set them.
        DialogResult = False
    End Sub
End Class
