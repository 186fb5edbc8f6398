Option Compare Text
Imports gartara

''' <summary>
''' Payments taken with sales orders before invoicing: those not yet posted, or those of the chosen
''' month. A payment not yet posted can be deleted.
''' </summary>
Partial Public Class PrePaymentsPage

    ''' <summary>0 while the page sets its own controls, so their events load nothing.</summary>
    Private lf As Integer = 0

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        DatePickerTransaction.SelectedDate = Now
        lf = 1
        loadPayments()
    End Sub

    Private Sub loadPayments()
        If lf = 0 Then Exit Sub
        Dim gl As New serviceDataContracts.glData
        If Not settings.DateInterval(DatePickerTransaction, gl, True) Then Exit Sub
        Try
            ' -1 takes every payment method. The service lists the period's payments when
            ' NotPosted is True, and every payment not yet posted when it is False.
            Dim ws As ISales = ChannelFactoryS.CreateChannel
            Dim dt As DataTable = ws.loadPrePaidTrnReport(gl, -1, chkNotPosted.IsChecked = False, My.Settings.UserID, m_UserS).Tables(0)
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            dgRecords.ItemsSource = dt.DefaultView
            txtCaptionText.Text = pelrirex.Strings1.RecordsFound(dt.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub chkNotPosted_Click(sender As Object, e As RoutedEventArgs)
        loadPayments()
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        loadPayments()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim row As DataRowView = TryCast(dgRecords.SelectedItem, DataRowView)
        If row Is Nothing Then Exit Sub
        If CBool(row("Posted")) Then
            MessageBox.Show("This payment is posted.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        If MessageBox.Show("Delete this payment?", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
        Try
            Dim ws As ISales = ChannelFactoryS.CreateChannel
            Dim result As Integer = ws.DeletePrepaidRecordBeforePosting(CInt(row("TransactionID")), My.Settings.UserID, m_UserS)
            CType(ws, System.ServiceModel.Channels.IChannel).Close()
            If result <> 99 Then MessageBox.Show("The payment was not deleted.", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Exception
            ErrorLog.WriteMsg(Title & " , Error - unable to delete the payment", ex, False)
        End Try
        loadPayments()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        If NavigationService.CanGoBack Then NavigationService.GoBack()
    End Sub

End Class
