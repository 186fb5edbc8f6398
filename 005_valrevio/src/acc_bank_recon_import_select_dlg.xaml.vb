' Small modal window: each of the three choice handlers closes it with DialogResult True, and OK
' closes it with False, so callers see only that result.
Imports System.Windows

''' <summary>
''' acc_bank_recon_import_select_dlg
''' </summary>
Partial Public Class acc_bank_recon_import_select_dlg
	Inherits Window

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()
	End Sub
	''''''''''''''''''

	Private Sub chk1_click(sender As Object, e As RoutedEventArgs)
		Me.DialogResult = True
	End Sub

	Private Sub chk2_click(sender As Object, e As RoutedEventArgs)
		Me.DialogResult = True

	End Sub

	Private Sub chk3_click(sender As Object, e As RoutedEventArgs)
		Me.DialogResult = True

	End Sub

	Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
		Me.DialogResult = False
	End Sub


End Class
