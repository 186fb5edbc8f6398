''' <summary>
''' Production at a glance, opened from the dashboard's sales order backlog: the quantities
''' completed in the week and month to date on the chosen day and a year before (plnActSum
''' "cumulative"), and the way on to the order lines status and the production menu.
''' </summary>
Partial Public Class ProductionPage

    Private lf As Integer

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        lf = 0
        DatePickerTransaction.SelectedDate = Now
        loadPage()
        lf = 1
    End Sub

    Private Sub loadPage()
        ActivitySummaryPage3.showWeekMonthYears(Me, DatePickerTransaction, Function(op, gl) op.plnActSum(gl, "cumulative", My.Settings.UserID, m_UserS), "Completed",
                                                txtCompletedWeekThisYear, txtCompletedMonthThisYear, txtCompletedWeekPrevYear, txtCompletedMonthPrevYear)
    End Sub

    Private Sub DatePickerTransaction_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        loadPage()
    End Sub

    Private Sub hyperLinkOrderStatus_Click(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(New ProdOrderStatPage(""))
    End Sub
End Class
