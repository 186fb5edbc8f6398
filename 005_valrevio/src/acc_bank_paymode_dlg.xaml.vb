' Modal WPF dialog that collects one bank payment: an amount, a payment type from the cached bank
' transaction types, and a reference. In multi-currency mode the user types a foreign amount, and
' the local amount is derived from it by dividing by the conversion rate, so the local box is
' read-only. Edits made with Enter, with the mouse leaving a box, or with OK all go through
' receiptUpdate or ForeignReciptUpdate, which parse the text into m_receipt. validateAndClose then
' checks m_receipt, the reference and the selection. The chosen payment type index is stored in
' the current user's registry, keyed by window name and ledger.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports mireto

''' <summary>
''' Interaction logic for acc_bank_paymode_dlg.xaml
''' </summary>
Partial Public Class acc_bank_paymode_dlg
	''''''''''''''''''''''''''''''''''
	'''' Dialog for Bank Recon Items
	''''''''''''''''''''''''''''''''''
	Inherits Window
	Public Value As Decimal
	''' <summary>
	''' Code and CodeName are filled from the selected row only when validation reaches the
	''' selection check, and callers read them together with m_receipt.
	''' </summary>
	Public Code As String = ""
	Public CodeName As String = ""
	''' <summary>
	''' Local-amount format: four decimals by default, N5 in multi-currency mode, and N6 when the
	''' dialog opens with a positive foreign amount.
	''' </summary>
	Public strRoundDec As String = "N4"
	'
	Private m_multiCurrency As Boolean
	Private m_CurrencySymbol2 As String
	Private m_ConversionRate As Decimal
	''' <summary>
	''' The ledger is part of the registry key name, so each ledger keeps its own default payment
	''' type.
	''' </summary>
	Private m_ledger As String = "GEN"
	'
	Public m_receipt As Decimal 'INITIAL SETTINGS AND RECIEPT
	Private m_ForeignReceipt As Decimal 'Foreign value

	Public Sub New(ByVal multiCurrency As Boolean, ByVal CurrencySymbol2 As String, ByVal ConversionRate As Decimal, ByVal ledger As String, ByVal initialValue As Decimal, ByVal initialValueForeign As Decimal)
		' This call is required by the designer.
		InitializeComponent()
		m_multiCurrency = multiCurrency
		m_CurrencySymbol2 = CurrencySymbol2
		m_ConversionRate = ConversionRate
		m_ledger = ledger
		m_receipt = initialValue
		m_ForeignReceipt = initialValueForeign
	End Sub


	''' <summary>
	''' Transaction types are bound before the saved index is applied, and setForeignCurrencyMode
	''' runs before the N6 switch, so the rate label keeps five decimals.
	''' </summary>
	Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
		lblValue.Text = "Amount in " & My.Settings.CurrencySymbol
		txtReceipt1.Text = m_receipt.ToString(strRoundDec)
		'
		setTransactionTypes()

		'
		setForeignCurrencyMode(m_multiCurrency)

		If txtPaymentReference.Text = "" Then txtPaymentReference.Text = "Payment"

		'
		'SET DEFAULT PAYMENT TYPE
		Try
			Dim regKey As Microsoft.Win32.RegistryKey
			' A missing key leaves the selection unset, and read or conversion errors are caught
			' so loading continues.
			regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_ledger, True)
			If Not regKey Is Nothing Then
				cmbPayType.SelectedIndex = Convert.ToInt32(regKey.GetValue("method", "0"))
				regKey.Close()
			End If
		Catch ex As Exception
		End Try
		txtReceipt1.Focus()
		'
		If m_multiCurrency Then
			' A preloaded foreign amount is converted at once, so the local box shows the derived
			' value; for example, 150 at rate 1.5 shows 100.000000.
			If m_ForeignReceipt > 0 Then
				strRoundDec = "N6"
				txtForeignReceipt1.Text = m_ForeignReceipt.ToString("N5")
				ForeignReciptUpdate()
			End If
			txtForeignReceipt1.Focus()
		End If
	End Sub

	''' <summary>
	''' Single-currency mode collapses row 3 to auto height; multi-currency mode stretches row 2 and
	''' disables the local box, whose value is derived.
	''' </summary>
	Private Sub setForeignCurrencyMode(multi As Boolean)
		If Not multi Then
			dg1.RowDefinitions(3).Height = New GridLength(1, GridUnitType.Auto)
			txtForeignReceipt1.Visibility = Windows.Visibility.Collapsed
			lblForeign.Visibility = Windows.Visibility.Collapsed
			Height = 200
		Else
			strRoundDec = "N5"
			Height = 250
			dg1.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Star)
			txtForeignReceipt1.Visibility = Windows.Visibility.Visible
			lblForeign.Visibility = Windows.Visibility.Visible
			lblForeign.Text = "Foreign " & m_CurrencySymbol2
			' A zero rate is replaced by 1 before dividing, and the label shows the inverse, so
			' rate 2 displays @0.50000.
			If m_ConversionRate = 0 Then m_ConversionRate = 1
			lblValue.Text = "Amount in " & My.Settings.CurrencySymbol & " @" & (1 / m_ConversionRate).ToString(strRoundDec)

			txtReceipt1.IsEnabled = False
			txtReceipt1.Background = Brushes.WhiteSmoke
		End If
	End Sub

	Private Sub setTransactionTypes()
		Dim dsRef As DataTable
		'
		cmbPayType.SelectedValuePath = "CodeID"
		dsRef = AttributeCache.BankTransactionTypes()
		cmbPayType.ItemsSource = dsRef.DefaultView
	End Sub


#Region "Receipt"
	Private Sub txtReceipt_KeyUp(sender As Object, e As KeyEventArgs)
		txtReceipt1.Background = Brushes.White
		If e.Key = Key.Enter Then
			receiptUpdate()
		End If
	End Sub
	Private Sub txtReceipt_MouseLeave(sender As Object, e As MouseEventArgs)
		receiptUpdate()
	End Sub
	''' <summary>
	''' m_receipt changes only on valid text; invalid text keeps the previous amount and turns the
	''' box yellow.
	''' </summary>
	Private Sub receiptUpdate()
		'' Validate!

		Dim strNew As String = txtReceipt1.Text
		Dim error1 As Decimal

		If Not verifyDecimal.valid(strNew, error1) Then
			txtReceipt1.ToolTip = "Entry must be a value"
			txtReceipt1.Background = Brushes.Yellow
		Else
			txtReceipt1.Background = Brushes.White
			m_receipt = Convert.ToDecimal(txtReceipt1.Text)
			txtReceipt1.Text = m_receipt.ToString(strRoundDec)
		End If
	End Sub
#End Region
	''''''''''''''''''''''''''

	Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
		' Converts the current entry text first, so a value typed without Enter or leaving
		' the box still counts.
		If m_multiCurrency Then ForeignReciptUpdate() Else receiptUpdate()
		validateAndClose(True)
	End Sub

	Private Sub validateAndClose(close As Boolean)
		' The text is checked for format only, while the range checks use m_receipt, so the entry
		' must be converted first, as btnOK_Click does.
		Dim strNew As String = txtReceipt1.Text
		Dim error1 As Decimal
		Dim selectedRow As DataRowView
		'
		txtReceipt1.Background = Brushes.White
		txtPaymentReference.Background = Brushes.White
		cmbPayType.Background = Brushes.White

		Dim checkOK As Boolean = True
		If txtPaymentReference.Text = "" Then
			txtPaymentReference.ToolTip = "entry required"
			txtPaymentReference.Background = Brushes.Yellow
			checkOK = False
		End If

		If Not verifyDecimal.valid(strNew, error1) Then
			txtReceipt1.ToolTip = "Entry must be a value"
			txtReceipt1.Background = Brushes.Yellow
			checkOK = False
			' Invalid text returns immediately, so the payment type is not checked and
			' DialogResult stays unset.
			Return
		End If
		If m_receipt < 0 Then
			txtReceipt1.ToolTip = "Value cannot be negative"
			txtReceipt1.Background = Brushes.Yellow
			checkOK = False
		End If
		If m_receipt = 0 Then
			txtReceipt1.ToolTip = "Value cannot be zero"
			txtReceipt1.Background = Brushes.Yellow
			checkOK = False
		End If
		If cmbPayType.SelectedIndex >= 0 Then
			selectedRow = cmbPayType.SelectedItem
			Code = selectedRow.Item("Code")
			CodeName = selectedRow.Item("CodeName")
		Else
			cmbPayType.ToolTip = "Payment type must be selected"
			cmbPayType.Background = Brushes.Yellow
			checkOK = False
		End If

		' Setting DialogResult closes the modal window; passing False for close runs the checks
		' without closing.
		If checkOK AndAlso close Then Me.DialogResult = True

	End Sub

	Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
		Me.DialogResult = False
	End Sub

	Private Sub cmbDefaultPayMethod_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
		' Marking the event handled stops it bubbling to parent elements.
		e.Handled = True
	End Sub

#Region "Foreign"
	Private Sub txtForeignReceipt_MouseLeave(sender As Object, e As MouseEventArgs)
		ForeignReciptUpdate()
	End Sub

	Private Sub txtForeignReceipt_KeyUp(sender As Object, e As KeyEventArgs)
		txtForeignReceipt1.Background = Brushes.White
		If e.Key = Key.Enter Then
			ForeignReciptUpdate()
		End If
	End Sub

	Private Sub ForeignReciptUpdate()

		txtForeignReceipt1.Background = Brushes.White

		Dim strNew As String = txtForeignReceipt1.Text
		Dim error1 As Decimal

		If Not verifyDecimal.valid(strNew, error1) Then
			txtForeignReceipt1.ToolTip = "Entry must be a value"
			txtForeignReceipt1.Background = Brushes.Yellow

		Else
			If m_ConversionRate = 0 Then m_ConversionRate = 1
			m_ForeignReceipt = error1
			' The rate is foreign units per local unit, so 150 at 1.5 gives 100.
			m_receipt = m_ForeignReceipt / m_ConversionRate
			txtReceipt1.Text = m_receipt.ToString(strRoundDec)

		End If


	End Sub
#End Region
	'
	Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
		' Saves the selected index, including -1 when nothing is selected, for the next opening
		' with this window and ledger.
		writeKeys()
	End Sub

	Private Sub writeKeys()
		Dim regKey As Microsoft.Win32.RegistryKey
		Dim sKey As Microsoft.Win32.RegistryKey
		Dim SchKey As Microsoft.Win32.RegistryKey
		Dim rKey As Microsoft.Win32.RegistryKey
		'
		Try
			regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name & "_" & m_ledger, True)
			If Not regKey Is Nothing Then
				regKey.SetValue("method", cmbPayType.SelectedIndex.ToString)
				regKey.Close()
			Else
				'Need to create key
				rKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
				SchKey = rKey.CreateSubKey("Beltevex")
				sKey = SchKey.CreateSubKey(Me.Name & "_" & m_ledger)
				sKey.SetValue("method", cmbPayType.SelectedIndex.ToString)
				sKey.Close()
				SchKey.Close()
				rKey.Close()
			End If
		Catch ex As Exception

		End Try

	End Sub


End Class
