' Dialog that collects a from/to date range. The user can pick the dates directly, or choose a
' ledger period whose start and end then fill both date pickers. Periods load when the page loads,
' and the lf flag keeps period selection from touching the dates until loading has finished.
Imports System.Windows
Imports System.Windows.Controls
Imports pelrirex.paramo_res
Imports mireto

Public Class CmpFromToDialog
    Dim dtPeriods As New DataTable
    ''' <summary>
    ''' Stays 0 until Page_Loaded has filled the combo, so any selection change raised while loading
    ''' leaves the dates untouched.
    ''' </summary>
    Dim lf As Integer = 0

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getLedgerPeriods()
        lf = 1
    End Sub
    Private Sub DateFromSelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Marks the routed selection event handled so it stops travelling up to parent elements.
        e.Handled = True
    End Sub
    Private Sub DateToSelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub getLedgerPeriods()
        Dim glp As New glPeriods()
        ' The combo binds to this table's default view, so combo index N maps straight to
        ' dtPeriods.Rows(N).
        dtPeriods = glp.getGLPeriods(My.Settings.FiscalYrEnd).Copy()
        cmbLedgerPeriod.ItemsSource = dtPeriods.DefaultView
        cmbLedgerPeriod.SelectedIndex = -1
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Disabled first so a second click cannot fire before the dialog closes.
        btnOK.IsEnabled = False
        Me.DialogResult = True
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub cmbLedgerPeriod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim index As Integer = cmbLedgerPeriod.SelectedIndex
        If index < 0 Then Return
        If lf = 0 Then Return
        ' Selecting index 2, for example, copies row 2's PeriodStart and PeriodEnd into the two
        ' pickers.
        DateFrom.SelectedDate = dtPeriods.Rows(index).Item("PeriodStart")
        DateTo.SelectedDate = dtPeriods.Rows(index).Item("PeriodEnd")
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        saveIndexes()
    End Sub

    Private Sub saveIndexes()
    End Sub
End Class
