' Confirms the shipment of a set of picked stock lines for one customer account and produces its
' paperwork. On load it fills the ship-method list and the customer and company addresses, works
' out net weight, gross weight and volume from the lines, and restores the user's output options
' from the current-user registry. On confirm it sends the lines and shipment details to the
' operations service, and only after that succeeds does it print the packing slip, write the PDF,
' print address labels and e-mail, as chosen. The handlers share the address row indices, the lf
' loading flag, the shipping reference and the print-paging counters; options are written back to
' the registry on unload. Option Compare Text makes every string comparison in the file
' case-insensitive.
Option Compare Text
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.IO
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports Neodynamic.WinControls
Imports System.Drawing.Printing
Imports System.Windows.Media
Partial Public Class ShipmentConfirmDialog
    Inherits Window

    ''' <summary>
    ''' Filled by the caller before the window loads, one row per picked line. The code reads Pick,
    ''' NetWeight, GrossWeight, Volume, uomMultiple, OnOrder, WorkOrderID, LineNo, ItemNumber,
    ''' Description, ContractNo, LotNo, OrderPO, SaleUnit and, where the column exists, SerialNo.
    ''' Pending row errors block saving.
    ''' </summary>
    Public m_dtStockLines As New DataTable
    Private m_ShipMethodID As Integer
    Private m_AddressID As Integer
    Private m_AccountName As String
    Private m_AccountID As Integer
    ''' <summary>
    ''' Holds the preview text until btnPrintAll_Click fetches a real reference from the service, so
    ''' documents made before saving carry the preview text in place of a shipment number.
    ''' </summary>
    Public ShippingRefNo As String = pelrirex.Strings1.StatusPreview()
    ''' <summary>
    ''' Set only from a negative service return code, as its absolute value.
    ''' </summary>
    Public ShipID As Integer
    ''' <summary>
    ''' Becomes True only after the service accepts the shipment; the dialog closes with
    ''' DialogResult True either way, so callers read this flag to tell the outcomes apart.
    ''' </summary>
    Public isShipped As Boolean = False
    ''' <summary>
    ''' Folder for generated PDFs: restored from the registry, defaulted when empty or missing,
    ''' changed through the folder browser, and saved back on unload.
    ''' </summary>
    Private filepath As String = ""
    ''' <summary>
    ''' Full path of the last PDF written; used to open the file and as the e-mail attachment.
    ''' </summary>
    Private fullPath As String = ""
    ''' <summary>
    ''' lp is the next stock line to print, pc the pages printed so far and pt the total page count,
    ''' all reset in BeginPrint. lf stays 0 while lists and addresses load so the selection handlers
    ''' ignore those changes, and is 1 afterwards.
    ''' </summary>
    Private lp, pc, pt, lf As Integer
    ''' <summary>
    ''' Company addresses, loaded lazily from the attribute cache; emptying the table forces a
    ''' reload on the next lookup.
    ''' </summary>
    Private dtCmpAdr As New DataTable
    ''' <summary>
    ''' Customer addresses for m_AccountID, read from the database on every load.
    ''' </summary>
    Private dtToAdr As New DataTable
    ''' <summary>
    ''' Row indices into dtToAdr (invoice and ship-to) and dtCmpAdr (ship-from); -1 means no
    ''' address, and validateAddresses refuses to go on while any of them is -1.
    ''' </summary>
    Private adrInv As Integer = -1
    Private adrShipTo As Integer = -1
    Private adrShipFrom As Integer = -1
    ''' <summary>
    ''' Shipping charge sent to the service; taken from the ship method's standard charge or from a
    ''' valid typed value.
    ''' </summary>
    Private m_Shipping As Decimal
    Private m_CurrencySymbol As String
    ''' <summary>
    ''' Barcode control used only to draw onto the print page canvas when a barcode column is
    ''' selected.
    ''' </summary>
    Private BarcodeProfessional1 As New Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional
    ''' <summary>
    ''' The identifiers are stored before InitializeComponent, so they are already set while it
    ''' runs.
    ''' </summary>
    Public Sub New(ByVal ShipMethodID As Integer, ByVal AddressID As Integer, ByVal AccountName As String, ByVal AccountID As Integer)
        Me.m_ShipMethodID = ShipMethodID
        Me.m_AddressID = AddressID
        Me.m_AccountName = AccountName
        Me.m_AccountID = AccountID
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Order matters here: ship methods load while lf is still 0, saved options then overwrite the
    ''' defaults, and addresses load before lf is set to 1 so the later selections take effect. Any
    ''' exception is logged and leaves the window partly filled.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' The progress bar is shown only while e-mailing.
            ProgressBar1.Visibility = Windows.Visibility.Hidden
            isShipped = False
            loadShipMethod()
            ' With lf at 0, setShipCharges and the ship-to selection handler return at once while
            ' defaults and saved values go in.
            lf = 0
            Title = "Shipment Confirm - " & m_AccountName
            ' Defaults used when no registry key exists yet. In btnPrintAll_Click index 1 means
            ' PDF plus optional labels.
            cmbPrintAcrobat.SelectedIndex = 1
            NumericPrintCopies.Text = 1
            Dim RegistryKey As Microsoft.Win32.RegistryKey
            ' The key is named after the window's Name and opened writable. If it is missing the
            ' defaults above stay, and saveKeys creates it on unload.
            RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name, True)
            If Not RegistryKey Is Nothing Then
                ' saveKeys writes these values as strings ("True"/"False" and index text), and
                ' Convert turns them back; the second argument supplies the value when a name is
                ' absent.
                cmbPrintAcrobat.SelectedIndex = Convert.ToInt32(RegistryKey.GetValue("Position", 1))
                filepath = CStr(RegistryKey.GetValue("filepath", ""))
                NumericPrintCopies.Text = CStr(RegistryKey.GetValue("Copies", 1))
                chkIncludeAddressLabels.IsChecked = Convert.ToBoolean(RegistryKey.GetValue("Labels", 0))
                chkEMail.IsChecked = Convert.ToBoolean(RegistryKey.GetValue("email", 0))
                chkDisplayLineNos.IsChecked = Convert.ToBoolean(RegistryKey.GetValue("lineno", 1))
                txtGoodsType.Text = CStr(RegistryKey.GetValue("goodstype", ""))
                cmbBarCodeColumn.SelectedIndex = Convert.ToInt32(RegistryKey.GetValue("cmbBarCodeColumn", 0))
                RegistryKey.Close()
            End If

            lblShipMethod.Text = CLabels.ShipMethod()
            txtDocName.Text = CLabels.ShipNotification()
            lblShipCharge.Text = CLabels.ShipCharge()
            lblTrackingNo.Text = CLabels.ShipTrackNo()


            lblInvoiceAdr.Text = CLabels.InvoiceToAddress()
            lblShippingAdr.Text = CLabels.ShipToAddress()
            lblTypeOfGoods.Text = CLabels.ShipTypeOfGoods()
            lblPacks.Text = CLabels.ShipPacks()
            lblPallets.Text = CLabels.ShipPallets()
            btnPrintDatatable.ToolTip = "Print " & CLabels.PackingSlip()

            ' An empty saved path falls back to the standard shipping folder.
            If filepath.Length = 0 Then
                filepath = filepaths.Shipping()
            End If
            lblpdfFilepath.Text = filepath


            ' loadAddress fills dtToAdr, shows the invoice and ship-to addresses and sets
            ' adrShipTo; it leaves lf at 1.
            loadAddress()
            lf = 1
            ' Now that lf is 1, a change of selection here runs
            ' cmbAddressIndexShip_SelectionChanged, which moves adrShipTo to the matching row.
            cmbAddressIndexShip.SelectedValue = m_AddressID
            cmbShipMethod.SelectedValue = m_ShipMethodID
            ' Called directly because the method was selected in loadShipMethod while lf was 0,
            ' and setting the same value again raises no change event.
            setShipCharges()
            ' Each total is the per-unit column times Pick, summed over the lines; for example
            ' lines of 1.5 × 4 and 0.25 × 10 give a net weight of 8.50.
            txtNetWeight.Text = getNetWeight.ToString("N2")
            txtGrossWeight.Text = getGrossWeight().ToString("N2")
            txtTotalVolume.Text = getVolume.ToString("N2")
            ' The settings unit with "3" appended labels a cubic volume.
            lblDimUnit.Text = My.Settings.DimensionUnit & "3"
            lblWeightUnit.Text = My.Settings.MassUnit


            ' Shows the preview reference until the shipment is saved and the real number replaces
            ' it.
            setOrderReferenceText("Preview")
            barcodefirsttimeload()
            setInitialBarcodeProperties()
            txtTrackNo.Focus()  'default focus
        Catch ex As Exception
            ErrorLog.WriteMsg("Unable to Load " & Me.Title, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the library licence and the bar layout used by PrintPage. Any failure is logged without
    ''' a message box, and the window goes on loading.
    ''' </summary>
    Private Sub setInitialBarcodeProperties()
        Try
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseOwner = "<license-owner>"
            Neodynamic.WinControls.BarcodeProfessional.BarcodeProfessional.LicenseKey = "<license-key>"
            ' The bar width comes from settings; the quiet zone and margins are zero so the
            ' barcode starts exactly at the point PrintPage passes in.
            BarcodeProfessional1.BarHeight = 0.5
            BarcodeProfessional1.BarWidth = CSng(My.Settings.defBarWidth)
            BarcodeProfessional1.QuietZoneWidth = 0
            BarcodeProfessional1.TopMargin = 0
            BarcodeProfessional1.BottomMargin = 0
            BarcodeTypeSetsymbology()
        Catch ex As Exception
            Dim str2Log As String = Me.Title & " , Error  - unable to set barcode properties"
            ErrorLog.WriteMsg(str2Log, ex, False)
        End Try
    End Sub
    Private Sub BarcodeTypeSetsymbology()
        ' The symbology and Code128 character set are chosen by their numeric enum values.
        BarcodeProfessional1.Symbology = CType(5, Neodynamic.WinControls.BarcodeProfessional.Symbology)
        BarcodeProfessional1.Code128CharSet = CType(2, Neodynamic.WinControls.BarcodeProfessional.Code128)

    End Sub

    Private Sub barcodefirsttimeload()

    End Sub


    ''' <summary>
    ''' Runs on the UI thread through the dispatcher; it only steps the bar by one.
    ''' </summary>
    Private Sub IncremenetProgressBarDelegate()
        ProgressBar1.Value += 1
    End Sub
    Private Sub IncrementProgressBar()
        ' Invoking at Background priority from the UI thread lets the dispatcher run queued
        ' higher-priority work, such as rendering, before the increment, so the bar can repaint
        ' between steps.
        Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(AddressOf IncremenetProgressBarDelegate))
    End Sub
    ''' <summary>
    ''' The function name serves as the accumulator. Zero lines give 0, and a DBNull in Volume or
    ''' Pick makes CDec throw, which Page_Loaded catches and logs.
    ''' </summary>
    Private Function getVolume() As Decimal
        Dim i As Integer
        getVolume = 0
        For i = 0 To m_dtStockLines.Rows.Count - 1
            getVolume = getVolume + (CDec(m_dtStockLines.Rows(i).Item("Volume")) * CDec(m_dtStockLines.Rows(i).Item("Pick")))
        Next i
    End Function
    ''' <summary>
    ''' Marking the event handled stops the selection change from bubbling to parent elements; the
    ''' same pattern is used by the other one-line handlers below.
    ''' </summary>
    Private Sub cmbBarCodeColumn_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shared by several text boxes; the box is taken from the event source, so one handler serves
    ''' them all.
    ''' </summary>
    Private Sub TextChanged_ValidateDecimal(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim txtbox As TextBox = DirectCast(e.Source(), TextBox)
        ControlValidations.DecimalValidate(txtbox)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Flags a non-numeric net weight in yellow. A valid net weight greater than a valid gross
    ''' weight lifts the gross to match, keeping gross ≥ net: net 12.5 with gross 10 makes gross
    ''' 12.5. An invalid gross weight is left as it is.
    ''' </summary>
    Private Sub txtNetWeight_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim strData As String = txtNetWeight.Text
        Dim decData As Decimal
        Dim decGWData As Decimal
        If mireto.verifyDecimal.valid(strData, decData) = False Then
            txtNetWeight.ToolTip = "Entry must be a value"
            txtNetWeight.Background = Brushes.Yellow
        Else
            txtNetWeight.Background = Brushes.White
            txtNetWeight.ToolTip = ""

            'do gross weight manipulations
            If mireto.verifyDecimal.valid(txtGrossWeight.Text, decGWData) Then
                If CDec(txtNetWeight.Text) > decGWData Then
                    txtGrossWeight.Text = txtNetWeight.Text
                End If
            End If
        End If
    End Sub

    Private Sub TextChanged_ValidateWholeNumber(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim txtbox As TextBox = DirectCast(e.Source(), TextBox)
        ControlValidations.WholeNumber(txtbox)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Replaces whatever is in the preview block with one bold, dark-blue run holding the
    ''' reference.
    ''' </summary>
    Private Sub setOrderReferenceText(ByVal ReferenceNo As String)
        txtPreview.Inlines.Clear()

        Dim DocumentRef As New Run(ReferenceNo)
        DocumentRef.Foreground = Brushes.DarkBlue
        DocumentRef.FontWeight = FontWeights.DemiBold
        txtPreview.Inlines.Add(DocumentRef)


    End Sub
    Private Sub cmbPrintAcrobat_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    Private Sub chkEMail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Enter or Return commits the typed charge through updateShippingCharge.
    ''' </summary>
    Private Sub txtShipmentCharges_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Or e.Key = Key.Return Or e.Key = Key.Return Then

            updateShippingCharge()

        End If
    End Sub

    ''' <summary>
    ''' Swaps the display text for the bare figure without the currency symbol and focuses the box,
    ''' so the value can be edited and then committed with Enter.
    ''' </summary>
    Private Sub MouseEnter_CurrencySymbol(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        txtShipmentCharges.Text = m_Shipping.ToString("N2")
        txtShipmentCharges.Focus()
    End Sub

    ''' <summary>
    ''' An invalid entry leaves m_Shipping unchanged and marks the box yellow. A valid one is
    ''' stored, shown again with the currency symbol, and focus moves to the confirm button.
    ''' </summary>
    Private Sub updateShippingCharge()
        txtShipmentCharges.Background = Brushes.White
        Dim decResult As Decimal
        If mireto.verifyDecimal.valid(txtShipmentCharges.Text, decResult) = False Then
            txtShipmentCharges.ToolTip = "Charges must be a value"
            txtShipmentCharges.Background = Brushes.Yellow
            Exit Sub
        End If
        m_Shipping = decResult
        txtShipmentCharges.Text = My.Settings.CurrencySymbol & m_Shipping.ToString("N2")
        btnPrintAll.Focus()
    End Sub

    Private Sub cmbShipMethod_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        setShipCharges()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Does nothing with no selection or while loading (lf = 0). cmbShipMethod is bound to this
    ''' table's DefaultView, so the selected index is used as the row index. Changing the method
    ''' replaces any typed charge with that method's standard charge.
    ''' </summary>
    Private Sub setShipCharges()
        If cmbShipMethod.SelectedIndex < 0 Then Exit Sub
        If lf = 0 Then Exit Sub
        m_Shipping = Functions1.ShipMethods().Rows(cmbShipMethod.SelectedIndex).Item("StdCharge")
        txtShipmentCharges.Text = My.Settings.CurrencySymbol & m_Shipping.ToString("N2")

    End Sub

    Private Sub NumericPrintCopies_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' SelectedValuePath lets SelectedValue be set and read as a ShipMethodID, both here and in
    ''' Page_Loaded and btnPrintAll_Click.
    ''' </summary>
    Public Sub loadShipMethod()
        Try
            cmbShipMethod.SelectedValuePath = "ShipMethodID"
            cmbShipMethod.ItemsSource = Functions1.ShipMethods().DefaultView
            cmbShipMethod.SelectedValue = m_ShipMethodID

        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title, "Ship Methods"), ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' While btnPrintAll is still enabled the shipment has not been saved, so closing asks first
    ''' and Cancel keeps the window open. Once saved, it closes at once. Both paths set DialogResult
    ''' True.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim msgRes As String
        If btnPrintAll.IsEnabled = True Then
            msgRes = MessageBox.Show("Exit without completing Shipment?", Me.Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If msgRes = MessageBoxResult.OK Then
                Me.DialogResult = True
                Exit Sub
            End If
        Else

            Me.DialogResult = True
        End If


    End Sub
    ''' <summary>
    ''' btnPrintAll.IsEnabled is passed as the preview flag, so before saving the PDF is written
    ''' under the preview name and after saving under the shipment reference.
    ''' </summary>
    Private Sub btnPDF_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If preSaveChecks() = False Then Exit Sub
        If validateAddresses(False) = False Then Exit Sub
        SaveAsPDF(btnPrintAll.IsEnabled)
    End Sub

    ''' <summary>
    ''' Prints the packing slip through the preview dialog without saving the shipment.
    ''' </summary>
    Private Sub btnPrintDatatable_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If preSaveChecks() = False Then Exit Sub
        If validateAddresses(False) = False Then Exit Sub
        printSN(True)

    End Sub
    ''' <summary>
    ''' Opens the label form interactively; unlike the other outputs it does not run
    ''' validateAddresses first.
    ''' </summary>
    Private Sub runNavigatePrintLabelsMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If preSaveChecks() = False Then Exit Sub

        printLabel(True)

    End Sub
    ''' <summary>
    ''' Checks run in order and stop at the first failure. A zero charge passes; only a negative one
    ''' is refused.
    ''' </summary>
    Private Function preSaveChecks() As Boolean
        txtShipmentCharges.Background = Brushes.White

        If m_dtStockLines.HasErrors Then
            MsgBox("Errors must be cleared before shipment details can be saved.", MsgBoxStyle.OkOnly, Me.Title)
            Return False
        End If
        ' Printers are needed only when labels are to be printed with the shipment; printSN checks
        ' again on its own.
        If chkIncludeAddressLabels.IsChecked = True Then
            If PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Title)
                Return False
            End If
        End If
        If m_Shipping < 0 Then
            txtShipmentCharges.ToolTip = "Shipping charge must be a value"
            txtShipmentCharges.Background = Brushes.Yellow
            Return False
        End If
        ' Each validator call stops the save at the first control that fails.
        If ControlValidations.cmbSelected(cmbShipMethod) = False Then Return False
        If ControlValidations.DecimalValidate(txtPallets) = False Then Return False
        If ControlValidations.DecimalValidate(txtTotalVolume) = False Then Return False
        If ControlValidations.DecimalValidate(txtGrossWeight) = False Then Return False
        If ControlValidations.DecimalValidate(txtNetWeight) = False Then Return False
        If ControlValidations.WholeNumber(txtPacks) = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Saves the shipment and then produces its outputs. A failure before or during the service
    ''' call ends the method with a status message and no documents. After a successful save, the
    ''' outputs chosen in cmbPrintAcrobat are produced and the document is logged.
    ''' </summary>
    Private Sub btnPrintAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_dtStockLines.Rows.Count = 0 Then
            MsgBox("No lines for shipping found.", MsgBoxStyle.OkOnly, Me.Title)
            Exit Sub
        End If
        If preSaveChecks() = False Then Exit Sub
        If validateAddresses(False) = False Then Exit Sub
        ' The reference is fetched before saving so the same number goes to the service and onto
        ' every document; an empty string is pickNoteRef's failure signal.
        ShippingRefNo = pickNoteRef()
        If ShippingRefNo.Length = 0 Then
            lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - unable to get shipping reference"
            Exit Sub
        End If
        m_dtStockLines.AcceptChanges()
        Dim proxy As gartara.IOperations = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim retCode As Integer
            Dim ShipAccept As Boolean
            proxy = globals2.ChannelFactoryOp.CreateChannel
            ' Named before copying, so the copy placed in the DataSet carries the name
            ' "stocklines".
            m_dtStockLines.TableName = "stocklines"
            m_dtStockLines.AcceptChanges()
            ' The UseName value of the selected ship-to row is sent as the ShipAccept flag.
            ShipAccept = dtToAdr.Rows(adrShipTo).Item("UseName")
            Dim m_dataSet As New DataSet
            m_dataSet.Tables.Clear()
            ' The set gets a copy, and m_dtStockLines itself stays outside it.
            m_dataSet.Tables.Add(m_dtStockLines.Copy)
            ' Return codes: 0 is a failure; 1 to 98 are failures, some with their own message; a
            ' negative value is success and carries the shipment id. Any other value, 99 or more,
            ' also takes the success path, leaving ShipID unchanged.
            retCode = proxy.updateShipping(m_dataSet, 6, m_dtStockLines.Rows.Count, m_Shipping, ShippingRefNo, m_AccountID, cmbShipMethod.SelectedValue, cmbAddressIndexShip.SelectedValue, txtTrackNo.Text, CInt(txtPacks.Text), CDec(txtNetWeight.Text), CDec(txtGrossWeight.Text), txtGoodsType.Text, CDec(txtPallets.Text), CDec(txtTotalVolume.Text), ShipAccept, My.Settings.UserID, globals1.m_UserS)

            ' The channel is closed before the code is checked, so every early exit below leaves
            ' it closed; an exception instead aborts it in the Catch block.
            DirectCast(proxy, ICommunicationObject).Close()
            If retCode = 0 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer()
                Exit Sub
            ElseIf retCode = 11 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - item does not exist"
                Exit Sub
            ElseIf retCode = 12 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - stock location does not exist"
                Exit Sub
            ElseIf retCode = 13 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - negative reserved stock at this location"
                Exit Sub
            ElseIf retCode = 14 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - negative stock at this location"
                Exit Sub
            ElseIf retCode = 16 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - no sales requirement found"
                Exit Sub
            ElseIf retCode = 18 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - issue quantity is negative"
                Exit Sub
            ElseIf retCode = 22 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - insufficient stock available. Refresh pick required"
                Exit Sub
            ElseIf retCode = 23 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - Pick Quantity greater than Sales Order Quantity"
                Exit Sub
            ElseIf retCode = 31 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - no sales requirement"
                Exit Sub
            ElseIf retCode = 32 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & " - sales requirement zero or negative"
                Exit Sub
            ElseIf retCode > 0 And retCode < 99 Then
                lblemailStatus.Text = pelrirex.StringsE.TrnFailedAtServer() & "  : error code " & retCode.ToString
                Exit Sub
            ElseIf retCode < 0 Then
                ' For example a return of -345 gives ShipID 345.
                ShipID = Math.Abs(retCode)

            End If
            setOrderReferenceText(ShippingRefNo.ToString)
            lblemailStatus.Text = pelrirex.Strings1.TransactionSaved()
            ' A disabled confirm button is the saved state: btnOK_Click stops asking, and
            ' SaveAsPDF receives False as its preview flag, so the file takes the shipment
            ' reference.
            btnPrintAll.IsEnabled = False
            isShipped = True
            Me.Cursor = Cursors.Arrow

        Catch ex As Exception
            If proxy IsNot Nothing Then DirectCast(proxy, ICommunicationObject).Abort()
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            Exit Sub
        Finally
            ' Finally restores the cursor on every path, including the Exit Sub in the Catch
            ' block.
            Me.Cursor = Cursors.Arrow
        End Try


        '**************************************************************************
        If cmbPrintAcrobat.SelectedIndex = 0 Then
            If chkIncludeAddressLabels.IsChecked = True Then printLabel(False)
            printSN(False)
        ElseIf cmbPrintAcrobat.SelectedIndex = 1 Then
            SaveAsPDF(btnPrintAll.IsEnabled)
            If chkIncludeAddressLabels.IsChecked = True Then printLabel(False)
        ElseIf cmbPrintAcrobat.SelectedIndex = 2 Then
            SaveAsPDF(btnPrintAll.IsEnabled)
            If chkIncludeAddressLabels.IsChecked = True Then printLabel(False)
            printSN(False)
        End If

        ' These locals shadow the filepath field, which is why the field is reached through Me.
        Dim fileref, filepath As String
        fileref = ""
        filepath = ""
        ' Printed mode logs the reference with the printed status text; the PDF modes log the file
        ' name and folder, and e-mail only in those modes when the box is ticked.
        If cmbPrintAcrobat.SelectedIndex = 0 Then
            fileref = ShippingRefNo
            filepath = pelrirex.Strings1.DocumentPrinted()
        ElseIf cmbPrintAcrobat.SelectedIndex = 1 Then
            fileref = lblPDFfilename.Text
            filepath = Me.filepath
            If chkEMail.IsChecked = True Then emailUsingProgressBar()
        ElseIf cmbPrintAcrobat.SelectedIndex = 2 Then
            fileref = lblPDFfilename.Text
            filepath = Me.filepath
            If chkEMail.IsChecked = True Then emailUsingProgressBar()
        End If
        UpdateFunctions.UpdateDocumentsLog(fileref, filepath, gartara.DocumentEnums.DocumentTypes.Shipping, gartara.DocumentEnums.DocumentSource.Shipping, m_AccountID)
        btnOK.Focus()

    End Sub

    ''' <summary>
    ''' The form gets copies of both address tables, so nothing it changes reaches this window. One
    ''' label is printed per pack, since PrintCopies comes from txtPacks. With showDialog the form
    ''' opens modally and its result is not acted on; without it the print runs at once.
    ''' </summary>
    Private Sub printLabel(ByVal showDialog As Boolean)
        Dim CS As New frmShippingPrintDLG
        CS.dtBadr = dtCmpAdr.Copy
        CS.dtCadr = dtToAdr.Copy
        CS.shipMethod = Functions1.ShipMethods().Rows(cmbShipMethod.SelectedIndex).Item("ShipMethod")
        CS.Customer = m_AccountName
        CS.AccountID = m_AccountID
        CS.ShippingRefNo = ShippingRefNo
        CS.netWeight = txtNetWeight.Text
        CS.deliverToIndex = adrShipTo
        CS.GoodsType = txtGoodsType.Text
        CS.fromIndex = adrShipFrom
        CS.TrackingNo = txtTrackNo.Text
        CS.PrintCopies = CInt(txtPacks.Text)
        If showDialog Then
            CS.ShowDialog()
            If CS.DialogResult = Forms.DialogResult.OK Then
            End If

        Else
            CS.runPrint()
            CS.PrintAddressLabels(False)
        End If

    End Sub

    ''' <summary>
    ''' Opens a fresh channel for one call. On any exception the channel is aborted, the error
    ''' logged and an empty string returned, which btnPrintAll_Click treats as failure.
    ''' </summary>
    Private Function pickNoteRef() As String
        Dim proxy As gartara.IOperations = Nothing
        Try
            proxy = globals2.ChannelFactoryOp.CreateChannel
            Dim shipRef As String = proxy.getShippingRef(My.Settings.AccountID, My.Settings.UserID, globals1.m_UserS).ToString
            DirectCast(proxy, ICommunicationObject).Close()
            Return shipRef
        Catch ex As Exception
            If proxy IsNot Nothing Then DirectCast(proxy, ICommunicationObject).Abort()
            Dim str2Log As String = Me.Title & " , Error  - unable to get ship reference "
            ErrorLog.WriteMsg(str2Log, ex, False)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Reads the customer's addresses and fills both address boxes. lf is dropped to 0 around
    ''' ShippingSetup so the selection it makes in cmbAddressIndexShip does not run the change
    ''' handler, and it is 1 again when this returns normally. Errors are logged and give False.
    ''' </summary>
    Private Function loadAddress() As Boolean
        Try

            dtToAdr = Addresses.loadAddressNoCacheDB(gartara.ReportEnums.AddressEntities.Customer, m_AccountID)

            Addresses.ReadType(txtAddress1, dtToAdr, m_AccountName, True, adrInv, 1)
            lf = 0
            ' ShippingSetup returns the ship-to row index, preferring the address passed in
            ' m_AddressID.
            adrShipTo = Addresses.ShippingSetup(txtAddress2, cmbAddressIndexShip, dtToAdr, m_AccountName, False, m_AddressID)
            lf = 1
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title, "Address"), ex, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Ignored while loading. It finds the row in dtToAdr whose AddressID matches the newly
    ''' selected item, makes that row the ship-to index and redraws the address; if no row matches,
    ''' adrShipTo stays as it was.
    ''' </summary>
    Private Sub cmbAddressIndexShip_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lf = 0 Then Exit Sub
        Dim dv As DataRowView = e.AddedItems(0)
        Dim i As Integer

        For i = 0 To dtToAdr.Rows.Count - 1
            If dtToAdr.Rows(i).Item("AddressID") = dv("AddressID") Then
                adrShipTo = i
                Addresses.ReadIndex(txtAddress2, dtToAdr, m_AccountName, True, adrShipTo)

                Exit For
            End If
        Next
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Same pattern as getVolume: net weight per unit times Pick, summed; for example 2 lines of
    ''' 0.5 × 6 and 1.2 × 5 give 9.0.
    ''' </summary>
    Private Function getNetWeight() As Decimal
        Dim i As Integer
        Dim netWeight As Decimal
        For i = 0 To m_dtStockLines.Rows.Count - 1

            netWeight += CDec(m_dtStockLines.Rows(i).Item("NetWeight")) * CDec(m_dtStockLines.Rows(i).Item("Pick"))
        Next i
        Return netWeight
    End Function

    ''' <summary>
    ''' Gross weight per unit times Pick, summed over the lines; used as the starting gross weight
    ''' shown on load.
    ''' </summary>
    Private Function getGrossWeight() As Decimal
        Dim i As Integer
        Dim grossWeight As Decimal
        For i = 0 To m_dtStockLines.Rows.Count - 1
            grossWeight += CDec(m_dtStockLines.Rows(i).Item("GrossWeight")) * CDec(m_dtStockLines.Rows(i).Item("Pick"))
        Next i
        Return grossWeight
    End Function

    ''' <summary>
    ''' Makes sure the company table and ship-from index are set, then edits the dispatch address on
    ''' a copy. After an update the table is emptied so the next CompanyDispatchAddressIndex1 call
    ''' reloads it from the cache.
    ''' </summary>
    Private Sub btnModifyCompanyDispatchAddress_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        CompanyDispatchAddressIndex1()
        ' Then user is changing the address
        Dim frmAddress As New AddressEditWindow
        ' Centres on the primary screen; a 1080-high screen and a 600-high window give a top of
        ' 240.
        frmAddress.Top = (SystemParameters.PrimaryScreenHeight - frmAddress.Height) / 2
        frmAddress.Left = (SystemParameters.PrimaryScreenWidth - frmAddress.Width) / 2
        frmAddress.AdrIndex = adrShipFrom
        frmAddress.m_AccountID = My.Settings.AccountID
        frmAddress.m_AccountName = My.Settings.AccountName  'company name
        frmAddress.EntityType = gartara.ReportEnums.AddressEntities.Company  'company
        frmAddress.TypeID = gartara.ReportEnums.AddressTypes.Shipping    'Dispatch
        frmAddress.dtAddresses = dtCmpAdr.Copy
        If frmAddress.ShowDialog = True Then
            If frmAddress.isUpdated Then
                dtCmpAdr.Clear()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Edits the ship-to address on a copy. After an update the addresses are reloaded and the
    ''' edited address is selected by ID; since loadAddress leaves lf at 1, that selection runs the
    ''' change handler, which points adrShipTo at the new row.
    ''' </summary>
    Private Sub btnModifyShipTo_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Then user is changing the address
        Dim frmAddress As New AddressEditWindow
        frmAddress.Top = (SystemParameters.PrimaryScreenHeight - frmAddress.Height) / 2
        frmAddress.Left = (SystemParameters.PrimaryScreenWidth - frmAddress.Width) / 2
        frmAddress.AdrIndex = adrShipTo
        frmAddress.m_AccountID = m_AccountID
        frmAddress.m_AccountName = m_AccountName  'company name
        frmAddress.EntityType = 3  'Customer
        frmAddress.TypeID = 4 'delivery
        frmAddress.dtAddresses = dtToAdr.Copy
        If frmAddress.ShowDialog = True Then
            If frmAddress.isUpdated Then
                dtToAdr.Clear()
                loadAddress()
                cmbAddressIndexShip.SelectedValue = frmAddress.m_AddressID
            End If
        End If

    End Sub
    ''' <summary>
    ''' Loads the company addresses only when the table is empty, then finds the default address of
    ''' type 4. When none exists it shows a message and leaves adrShipFrom at -1; callers check the
    ''' index themselves.
    ''' </summary>
    Private Sub CompanyDispatchAddressIndex1()
        If dtCmpAdr.Rows.Count = 0 Then
            dtCmpAdr = AttributeCache.CompanyAddresses
        End If
        adrShipFrom = Addresses.getIndexDefault(dtCmpAdr, 4)
        If adrShipFrom = -1 Then
            MessageBox.Show(Addresses.FromAddressDefaultAddressNotFound(4), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Checks that the ship-from, invoice and ship-to indices are set, then calls eMailSend(False),
    ''' which checks e-mail addresses without sending. So printing, the PDF and e-mail all need
    ''' valid addresses in the dispatch and ship-to rows.
    ''' </summary>
    Private Function validateAddresses(ByVal mailDirect As Boolean) As Boolean
        'done only for the from address since these go together
        CompanyDispatchAddressIndex1()
        If adrShipFrom = -1 Then
            MessageBox.Show(Addresses.FromAddressDefaultAddressNotFound(4), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If adrInv = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, 1), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        If adrShipTo = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(m_AccountName, 4), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return eMailSend(False)
    End Function
    ''' <summary>
    ''' Builds the shipping notification PDF: a header box, ship-to and invoice boxes, a line table
    ''' paged over as many pages as needed, a summary block and a footer on every page. Preview
    ''' files share one fixed name and replace each other, since the stream uses FileMode.Create.
    ''' Errors are logged and give False.
    ''' </summary>
    Private Function SaveAsPDF(ByVal isPreview As Boolean) As Boolean
        Try
            ' Name pattern: standardised account name, document name with white space removed,
            ' then the reference, joined by underscores.
            Dim fileName As String = Strings2.StandardFileName(m_AccountName) & "_" & Strings2.StripWhiteSpace(txtDocName.Text) & "_" & ShippingRefNo.ToString
            Dim doc As New Obmevel.PDF.Document()
            doc.Options.Compress = True
            doc.Options.Encode = True

            doc.Info.Title = Me.Title
            doc.Info.Author = My.Settings.AccountName
            doc.Info.Creator = My.Settings.AccountName


            Dim style As New Obmevel.Drawing.Layout.Style With {.Font = New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Regular), .Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)}  'company name
            Dim PageHeadingNameTextStyle As New Obmevel.Drawing.Layout.Style With {.Font = New System.Drawing.Font("Arial", 9, System.Drawing.FontStyle.Regular), .Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)}   'company address
            Dim Smallstyle As New Obmevel.Drawing.Layout.Style With {.Font = New System.Drawing.Font("Arial", 7), .Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)}
            Dim style2 As New Obmevel.Drawing.Layout.Style With {.Font = New System.Drawing.Font("Arial", 8), .Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)}
            Dim Smallstyle2 As New Obmevel.Drawing.Layout.Style With {.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Italic), .Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)}
            Dim items_details_style As New Obmevel.Drawing.Layout.Style With {.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular), .Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)}
            Dim table As Obmevel.Drawing.Layout.Table.Table = Nothing
            Dim row As Obmevel.Drawing.Layout.Table.Row = Nothing
            Dim cell As Obmevel.Drawing.Layout.Table.Cell = Nothing

            Dim text As Obmevel.Drawing.Layout.Text.Text = Nothing

            Dim page As Obmevel.PDF.Page = doc.Pages.AddPage
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(250, 250, 250))
            page.Graphics.Pen = New System.Drawing.Pen(System.Drawing.Color.Gray)
            ' Page coordinates are in points; the header box spans 20 to 590 across and 25 to 205
            ' down, and the text block below is placed inside it.
            page.Graphics.DrawRoundRect(20, 25, 570, 180, 5, 5, Obmevel.Drawing.PaintMode.Stroke)

            text = New Obmevel.Drawing.Layout.Text.Text With {.Interval = 2}


            text.AddContent(txtDocName.Text & vbCr, style)


            ' The logo is drawn only when the cache holds one.
            Dim companyLogo() As Byte = AttributeCache.CompanyLogo
            If companyLogo IsNot Nothing Then
                Dim ms As MemoryStream = New MemoryStream(companyLogo)
                ms.Position = 0
                Dim myImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                page.Graphics.DrawImage(myImage, 100, 385, 50, myImage.Width, myImage.Height)
            End If

            text.AddContent(vbCr, PageHeadingNameTextStyle)
            text.AddContent(My.Settings.AccountName & vbCr, PageHeadingNameTextStyle)
            text.Style = Smallstyle
            ' The ship-from address comes from the company table at adrShipFrom, so
            ' validateAddresses must have set that index first.
            text.AddContent(Addresses.AddressString(dtCmpAdr, "", adrShipFrom, False).Trim & vbCr)
            text.AddContent(vbCr)


            Dim additionalInfo As String = ""
            If txtTrackNo.Text.Length > 0 Then
                additionalInfo = "            " & lblTrackingNo.Text & ": " & txtTrackNo.Text
            End If

            ' The width is set and the block measured before its position is set and it is drawn.
            text.Width = 570
            text.Measure(page.Graphics)

            text.Spacings.Bottom = 10
            text.Left = 30
            text.Top = 50
            text.Draw(page.Graphics)
            page.Graphics.Font = New System.Drawing.Font("Arial", 7)
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            ' Date, shipment number and ship method sit at fixed points along the bottom of the
            ' header box.
            page.Graphics.DrawString(30, 192, "Date ")
            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            page.Graphics.DrawString(60, 192, Now.ToString(settings.getDisplayDateformat()))

            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            page.Graphics.DrawString(312, 182, "Shipment No")
            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            page.Graphics.DrawString(365, 182, ShippingRefNo)

            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Bold)
            page.Graphics.DrawString(312, 192, lblShipMethod.Text)   'Shipping Method
            page.Graphics.Font = New System.Drawing.Font("Arial", 7, System.Drawing.FontStyle.Regular)
            ' Uses the same selected-index row lookup as setShipCharges; the tracking text is
            ' added only when a tracking number was entered.
            page.Graphics.DrawString(365, 192, Functions1.ShipMethods().Rows(cmbShipMethod.SelectedIndex).Item("ShipMethod") + additionalInfo)

            ' The two address boxes sit side by side below the header: 282.5 + 287.5 = 570, the
            ' same width as the header box.
            page.Graphics.DrawRoundRect(20, 205, 282.5, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)
            text = New Obmevel.Drawing.Layout.Text.Text With {.Interval = 2}

            text.Style = Smallstyle
            text.AddContent(lblShippingAdr.Text, Smallstyle2)
            text.AddContent(vbCr)

            text.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrShipTo, False).Trim & vbCr, Smallstyle)
            text.AddContent(vbCr)

            text.Width = 280
            text.Measure(page.Graphics)

            text.Left = 30
            text.Top = 215
            text.Spacings.Bottom = 10
            text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            text.Draw(page.Graphics)

            page.Graphics.DrawRoundRect(302.5, 205, 287.5, 115, 5, 5, Obmevel.Drawing.PaintMode.Stroke)
            text = New Obmevel.Drawing.Layout.Text.Text With {.Interval = 2}

            text.Style = Smallstyle
            text.AddContent(lblInvoiceAdr.Text & "  (" & m_AccountID.ToString & ")", Smallstyle2)
            text.AddContent(vbCr)

            text.AddContent(Addresses.AddressString(dtToAdr, m_AccountName, adrInv, False).Trim & vbCr, Smallstyle)
            text.AddContent(vbCr)

            text.Spacings.Bottom = 10
            text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
            text.Width = 280
            text.Measure(page.Graphics)

            text.Left = 312.5
            text.Top = 215

            text.Draw(page.Graphics)
            'end address*********
            'lines
            Dim m_PO As String = ""
            Dim m_LastPO As String = ""
            Dim m_LotNo As Boolean = False
            Dim m_SN As Boolean = False
            Dim m_ContractNo As Boolean = False
            Dim chk As Boolean
            ' First pass: an optional column appears when any line has a value. The PO list adds a
            ' PO each time it differs from the previous row and puts the newest first, so rows A,
            ' A, B, A give "A  B  A  ". With Option Compare Text, "po1" and "PO1" count as the
            ' same PO.
            chk = m_dtStockLines.Columns.Contains("SerialNo")
            m_LastPO = ""
            For i As Integer = 0 To m_dtStockLines.Rows.Count - 1
                If m_dtStockLines.Rows(i).Item("ContractNo").ToString <> "" Then m_ContractNo = True
                If m_dtStockLines.Rows(i).Item("LotNo").ToString <> "" Then m_LotNo = True
                If chk Then
                    If m_dtStockLines.Rows(i).Item("SerialNo").ToString <> "" Then m_SN = True
                End If
                If m_dtStockLines.Rows(i).Item("OrderPO").ToString <> m_LastPO Then
                    m_LastPO = CStr(m_dtStockLines.Rows(i).Item("OrderPO"))
                    m_PO = m_LastPO & "  " & m_PO
                End If
            Next

            ' newPage asks for a heading row on a new table. The first table starts at 322.5, just
            ' below the address boxes; tables on later pages start at 45, below the continuation
            ' header.
            Dim newPage As Boolean = True
            Dim frstHdr As Boolean = True ' used to initalize the script in the footer routine*********
            Dim MaxLimtPgShtHt = page.Height
            For i As Integer = 0 To m_dtStockLines.Rows.Count - 1
                If newPage Then
                    table = New Obmevel.Drawing.Layout.Table.Table With {.Borders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid), .CellPaddings = New Obmevel.Drawing.Layout.Paddings(5), .CellBorders = New Obmevel.Drawing.Layout.Borders(0.5F, System.Drawing.Color.Gray, System.Drawing.Drawing2D.DashStyle.Solid), .Left = 20}

                    If frstHdr Then
                        table.Top = 322.5
                        frstHdr = False
                    Else
                        table.Top = 45
                    End If

                    row = table.AddRow

                    ' The line-number and contract columns are added only when shown, and each
                    ' data row below checks the same conditions so its cells stay aligned with the
                    ' headings.
                    If chkDisplayLineNos.IsChecked = True Then 'Show

                        cell = row.AddCell

                        cell.WidthPercentage = 7

                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)

                        text = cell.AddText

                        text.Style = Smallstyle

                        text.AddContent("Line No")

                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    End If

                    cell = row.AddCell

                    cell.WidthPercentage = 9

                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)

                    text = cell.AddText

                    text.Style = Smallstyle
                    Dim itmno As String = "ItemNumber"
                    text.AddContent(itmno)

                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell

                    cell.WidthPercentage = 12

                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)

                    text = cell.AddText

                    text.Style = Smallstyle

                    text.AddContent("Description")

                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    'Cust PO has moved to the last line at the bottom not worried in view of low space
                    If m_ContractNo Then   'so allows for the client to type in irrelevant information into CustomerPO
                        cell = row.AddCell

                        cell.WidthPercentage = 8
                        cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)
                        text = cell.AddText
                        text.Style = Smallstyle
                        text.AddContent("Contract No")

                        cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    End If

                    cell = row.AddCell

                    cell.WidthPercentage = 5

                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)

                    text = cell.AddText

                    text.Style = Smallstyle

                    text.AddContent("Quantity")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell

                    cell.WidthPercentage = 5

                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)

                    text = cell.AddText

                    text.Style = Smallstyle

                    text.AddContent("Outstanding")

                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle

                    cell = row.AddCell

                    cell.WidthPercentage = 6

                    cell.BackColor = System.Drawing.Color.FromArgb(250, 250, 250)

                    text = cell.AddText

                    text.Style = Smallstyle

                    text.AddContent("Unit")
                    cell.VerticalAlignment = Obmevel.Drawing.Layout.VerticalAlignment.Middle
                    newPage = False

                End If

                ' Row count before this line's rows are added, so that on overflow exactly this
                ' line's rows can be removed.
                Dim lineFirstRow As Integer = table.Rows.Size
                row = table.AddRow

                If chkDisplayLineNos.IsChecked = True Then
                    cell = row.AddCell

                    cell.WidthPercentage = 7

                    cell.BackColor = System.Drawing.Color.White

                    text = cell.AddText

                    text.Style = Smallstyle

                    text.AddContent(m_dtStockLines.Rows(i).Item("LineNo"))

                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                End If

                cell = row.AddCell

                cell.WidthPercentage = 9

                cell.BackColor = System.Drawing.Color.White

                text = cell.AddText

                text.Style = Smallstyle

                text.AddContent(m_dtStockLines.Rows(i).Item("ItemNumber"))

                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                cell = row.AddCell

                cell.WidthPercentage = 12

                cell.BackColor = System.Drawing.Color.White

                text = cell.AddText

                text.Style = Smallstyle

                text.AddContent(m_dtStockLines.Rows(i).Item("Description"))

                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                'Cust PO has moved to the last line at the bottom not worried in view of low space

                If m_ContractNo Then 'so allows for the client to type in irrelevant information into CustomerPO

                    cell = row.AddCell

                    cell.WidthPercentage = 8

                    cell.BackColor = System.Drawing.Color.White

                    text = cell.AddText

                    text.Style = Smallstyle

                    text.AddContent(m_dtStockLines.Rows(i).Item("ContractNo"))

                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                End If

                cell = row.AddCell

                cell.WidthPercentage = 5

                cell.BackColor = System.Drawing.Color.White

                text = cell.AddText

                text.Style = Smallstyle

                ' Quantity is shown in sale units: a Pick of 24 with uomMultiple 12 prints "2".
                text.AddContent(CDec(m_dtStockLines.Rows(i).Item("Pick") / m_dtStockLines.Rows(i).Item("uomMultiple")).ToString("N0"))


                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                cell = row.AddCell

                cell.WidthPercentage = 5

                cell.BackColor = System.Drawing.Color.White

                text = cell.AddText

                text.Style = Smallstyle

                ' Outstanding is OnOrder less everything picked so far for the same WorkOrderID up
                ' to this row, in sale units: OnOrder 100, an earlier row picking 30 and this row
                ' picking 20 give (100 − 50) / 1 = 50.
                text.AddContent(CDec((m_dtStockLines.Rows(i).Item("OnOrder") - getOutstanding(i, CInt(m_dtStockLines.Rows(i).Item("WorkOrderID")))) / m_dtStockLines.Rows(i).Item("uomMultiple")).ToString("N0"))

                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center

                cell = row.AddCell

                cell.WidthPercentage = 6

                cell.BackColor = System.Drawing.Color.White

                text = cell.AddText

                text.Style = Smallstyle

                text.AddContent(m_dtStockLines.Rows(i).Item("SaleUnit"))

                text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Center


                'end: test for new additional rows
                Dim lotWrittenToSmallRow As Boolean = False
                ' A lot number gets its own grey half-width row. A serial number then joins that
                ' row as an extra cell; with no lot row it gets a full-width row of its own.
                If m_LotNo AndAlso m_dtStockLines.Rows(i).Item("LotNo").ToString <> "" Then

                    row = table.AddRow
                    cell = row.AddCell
                    cell.WidthPercentage = 50
                    cell.BackColor = System.Drawing.Color.LightGray
                    text = cell.AddText
                    text.Style = Smallstyle2
                    text.AddContent("   Lot No:  ")
                    text.Style = Smallstyle
                    text.AddContent(m_dtStockLines.Rows(i).Item("LotNo"))
                    text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                    lotWrittenToSmallRow = True

                End If
                If Not lotWrittenToSmallRow And m_SN Then
                    If m_dtStockLines.Rows(i).Item("SerialNo") <> "" Then
                        row = table.AddRow
                        cell = row.AddCell
                        cell.WidthPercentage = 100
                        text = cell.AddText
                        text.Style = Smallstyle2
                        text.AddContent("   Serial No:  ")
                        text.Style = Smallstyle
                        text.AddContent(m_dtStockLines.Rows(i).Item("SerialNo"))
                        text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left
                    End If

                ElseIf m_SN Then
                    If m_dtStockLines.Rows(i).Item("SerialNo") <> "" Then
                        cell = row.AddCell
                        cell.WidthPercentage = 100
                        text = cell.AddText
                        text.Style = Smallstyle2

                        text.AddContent("   Serial No:  ")
                        text.Style = Smallstyle
                        text.AddContent(m_dtStockLines.Rows(i).Item("SerialNo"))

                        text.Alignment = Obmevel.Drawing.Layout.TextAlignment.Left

                    End If
                End If

                ' The cached layout is dropped so the measurement includes the rows just added.
                table.DropLayout()

                table.Width = 570

                table.Measure(page.Graphics)

                ' When the table plus a 50-point bottom margin would run past the page height, the
                ' rows of the last line are removed and i is stepped back. The loop's Next then
                ' lays that same line out again on a fresh page. For example, a first-page table
                ' starting at 322.5 may grow to page.Height − 372.5 before it breaks.
                If table.Top + table.Height + 50 > MaxLimtPgShtHt Then
                    i = i - 1    'backtrack one- highest value at the moment
                    While table.Rows.Size > lineFirstRow
                        table.Rows.Remove(table.Rows.Size - 1)  'remove the latest added incomplete row
                    End While
                    table.DropLayout()

                    table.Width = 570
                    table.Measure(page.Graphics)
                    table.Draw(page.Graphics)

                    ' The new page gets the continuation header, and newPage makes the next pass
                    ' start a fresh table with a heading row there.
                    page = doc.Pages.AddPage
                    newPage = True      'Dont forget to set the variable
                    pdfFunctions.StandardHeaderContinuation(text, CLabels.ShipNotification, m_AccountName & "   " & ShippingRefNo, page)
                End If
            Next

            ' The last table, whose rows did not overflow, is drawn on the current page.
            table.Draw(page.Graphics)
            Dim pghght As Single

            ' The summary starts 5 points below the table and needs about 90 points; otherwise it
            ' goes to the top of a new page, at 50.
            pghght = table.Top + table.Height + 5

            If pghght + 90 > MaxLimtPgShtHt Then
                page = doc.Pages.AddPage
                pghght = 50
                pdfFunctions.StandardHeaderContinuation(text, CLabels.ShipNotification, m_AccountName & "   " & ShippingRefNo, page)
            End If

            page.Graphics.Font = New System.Drawing.Font("Arial", 7)
            page.Graphics.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

            ' These fields passed preSaveChecks when called from a button; a non-numeric value
            ' here would throw and be logged.
            Dim numpallets As Decimal = CDec(txtPallets.Text)

            Dim numpacks As String = ""
            If numpallets > 0 Then numpacks = "    " & lblPallets.Text & ": " & numpallets.ToString("N2")

            Dim GrossWts As Decimal = CDec(txtGrossWeight.Text)
            Dim GrossWeightText As String = ""
            If GrossWts > 0 Then GrossWeightText = "    Gross Weight: " & GrossWts.ToString("N2") & My.Settings.MassUnit
            page.Graphics.DrawString(20, pghght, "Lines: " & m_dtStockLines.Rows.Count.ToString & "    " & lblPacks.Text & ": " & txtPacks.Text & numpacks & GrossWeightText)
            page.Graphics.DrawString(20, pghght + 10, "Customer PO: " & m_PO)
            If txtTrackNo.Text <> "" Then page.Graphics.DrawString(20, pghght + 20, lblTrackingNo.Text & ": " & txtTrackNo.Text)
            If txtGoodsType.Text <> "" Then page.Graphics.DrawString(20, pghght + 30, lblTypeOfGoods.Text & ": " & txtGoodsType.Text)

            ' Footers are added only after every page exists, so each knows the total: pgno(0)
            ' counts up and pgno(1) holds the page count, giving "1 of 3", "2 of 3", "3 of 3" for
            ' three pages.
            Dim pgno(1) As Integer
            pgno(0) = 0
            pgno(1) = doc.Pages.Content.Size
            While (pgno(0) < pgno(1))

                page = doc.Pages.Content(pgno(0))
                pgno(0) = pgno(0) + 1
                pdfFunctions.StandFooter(text, pgno(0), pgno(1), page, m_dtStockLines.Rows.Count)
                page.Graphics.Flush()
            End While

            ' A preview replaces the whole name with the preview text.
            If isPreview Then
                fileName = pelrirex.Strings1.StatusPreview()
            End If

            ' A missing folder falls back to the standard one, and the field keeps the fallback,
            ' so it is also what saveKeys stores.
            If (Not My.Computer.FileSystem.DirectoryExists(filepath)) Then filepath = filepaths.Shipping()
            fullPath = filepath & "\" & fileName & ".pdf"

            ' FileMode.Create replaces any file of the same name. fullPath is set first, so the
            ' open link and the e-mail use this file.
            Dim fs As New FileStream(fullPath, FileMode.Create, FileAccess.Write)
            doc.Generate(fs)
            lblPDFfilename.Text = fileName & ".pdf"

            fs.Close()
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToGenerateDocument(Me.Title), ex, False)
            Return False

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds up Pick for rows 0 to i whose WorkOrderID equals LineID, i.e. what this line and the
    ''' earlier rows of the same work order have picked. The Integer result converts the sums to
    ''' whole numbers.
    ''' </summary>
    Private Function getOutstanding(ByVal i As Integer, ByVal LineID As Integer) As Integer
        'finds what has been picked for the required line need when the onOrder (Replacement to QtyOrdered)exceeds that required by the actual 
        'current picklist.
        Dim x As Integer
        getOutstanding = 0
        For x = 0 To i
            If m_dtStockLines.Rows(x).Item("WorkOrderID") = LineID Then
                getOutstanding = getOutstanding + m_dtStockLines.Rows(x).Item("Pick")
            End If
        Next
    End Function
    ''' <summary>
    ''' Prints the packing slip through a preview dialog sized at 65% of the primary screen. The
    ''' preview is shown on every call, and the document is sent to the printer only when it closes
    ''' with OK. The page count comes from NumericPrintCopies.
    ''' </summary>
    Private Function printSN(ByVal ShowDialog As Boolean) As Boolean
        Try
            If PrinterSettings.InstalledPrinters.Count <= 0 Then
                MsgBox("No installed printers found", MsgBoxStyle.OkOnly, Me.Title)
                Return False
            End If
            Dim PrintDocument1 As New PrintDocument()
            '*** Link printing event handlers to our PrintDocument object ***
            AddHandler PrintDocument1.PrintPage, AddressOf Me.PrintPage
            AddHandler PrintDocument1.BeginPrint, AddressOf Me.BeginPrint


            Dim vrPrintPreview As New VR.PrintPreview.EnhancedPrintPreviewDialog
            vrPrintPreview.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width * 0.65
            vrPrintPreview.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height * 0.65
            vrPrintPreview.PrintPreviewControl.Zoom = 1

            PrintDocument1.DocumentName = Me.Title
            PrintDocument1.DefaultPageSettings.Landscape = False
            PrintDocument1.PrinterSettings.Copies = CInt(NumericPrintCopies.Text)
            vrPrintPreview.Document = PrintDocument1
            Dim result As Forms.DialogResult = vrPrintPreview.ShowDialog
            If result = Forms.DialogResult.OK Then
                PrintDocument1.Print()
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToPrint(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function


    Private Sub BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs)
        'set the position to start printing from- should be in BeginPrint
        '*** WARNING: BeginPrint event is fired each time the printing document is called ***
        '*** Reset pc and pt counters when BeginPrint event is fired ***
        lp = 0
        pc = 0
        pt = 0     ' pc = printing page counter, pt = total pages
    End Sub
    ''' <summary>
    ''' Draws one page per call: the full header on the first page or a continuation line later, a
    ''' heading row, and then as many lines as fit, starting at lp. It sets HasMorePages, adds the
    ''' summary on the last page and the footer on every page. State between calls lives only in lp,
    ''' pc and pt.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim HeadingToTextSeperation As Single
        Dim MarginLeft, MarginTop As Single
        Dim FontNormal, FontSmall As System.Drawing.Font
        Dim fntTitle As New System.Drawing.Font("Arial", 18, System.Drawing.FontStyle.Bold)
        Dim fntSubHeading As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular)
        FontSmall = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)
        FontNormal = New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)
        Dim FontBold As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
        Dim fontItalic As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Italic)
        Dim FontUnderlined As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Bold)
        Dim fnt As New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular)

        Dim ScriptHeight, text_height, title_text_height As Single

        MarginLeft = e.MarginBounds.Left : MarginTop = e.MarginBounds.Top
        ScriptHeight = FontSmall.GetHeight(e.Graphics)
        text_height = FontNormal.GetHeight(e.Graphics)
        title_text_height = fntSubHeading.GetHeight(e.Graphics)

        HeadingToTextSeperation = 35  'Also found in the footer printing
        Dim m_PO As String = ""
        Dim m_LastPO As String = ""
        Dim m_LotNo As Boolean = False
        Dim m_SN As Boolean = False
        Dim m_ContractNo As Boolean = False
        Dim chk As Boolean
        chk = m_dtStockLines.Columns.Contains("SerialNo")
        m_LastPO = ""
        ' Same first pass as in SaveAsPDF: optional columns appear when any line uses them, and
        ' the PO list collapses only consecutive repeats, newest first.
        For i As Integer = 0 To m_dtStockLines.Rows.Count - 1
            If m_dtStockLines.Rows(i).Item("ContractNo").ToString <> "" Then m_ContractNo = True
            If m_dtStockLines.Rows(i).Item("LotNo").ToString <> "" Then m_LotNo = True
            If chk Then
                If m_dtStockLines.Rows(i).Item("SerialNo").ToString <> "" Then m_SN = True
            End If

            If m_dtStockLines.Rows(i).Item("OrderPO").ToString <> m_LastPO Then
                m_LastPO = CStr(m_dtStockLines.Rows(i).Item("OrderPO"))
                m_PO = m_LastPO & "  " & m_PO
            End If
        Next

        ' Base column width is the margin width split into 4 columns, or 5 with contracts; 650 / 4
        ' = 162.5 is stored as 162 in the Integer.
        Dim calWidth As Integer = e.MarginBounds.Right - e.MarginBounds.Left
        Dim numcolums As Integer = 4
        If m_ContractNo Then
            numcolums = numcolums + 1
        End If

        calWidth = calWidth / numcolums

        Dim pglim As Single
        ' Height per line: two small-font lines plus one subheading line, and one small line more
        ' for each of lot and serial. The barcode mode replaces this with ten text lines plus a
        ' subheading, to leave room for the bars.
        pglim = ScriptHeight * 2 + title_text_height
        If m_LotNo Then pglim = pglim + ScriptHeight
        If m_SN Then pglim = pglim + ScriptHeight

        'overriding this data
        If cmbBarCodeColumn.SelectedIndex > 0 Then pglim = text_height * 10 + title_text_height
        ' The height kept free for a barcode, used for the page count and for the last-page space
        ' check.
        Dim Barcodeheight As Single = text_height * 4

        Dim formatter As New System.Drawing.StringFormat
        formatter.Trimming = System.Drawing.StringTrimming.EllipsisCharacter

        Dim formatter_c As New System.Drawing.StringFormat
        formatter_c.Alignment = System.Drawing.StringAlignment.Center

        Dim formatter_r As New System.Drawing.StringFormat
        formatter_r.Alignment = System.Drawing.StringAlignment.Far

        Dim PrintAreaText As New System.Drawing.RectangleF(MarginLeft, MarginTop, calWidth, text_height)
        Dim pencell As New System.Drawing.Pen(System.Drawing.Brushes.LightGray, 3.0F)

        '******************************
        If pc = 0 Then
            Dim dpwt As Single
            ' x of the right-hand column: half the margin width plus the left margin plus 25;
            ' margins 100 to 750 give 450.
            dpwt = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            dpwt = dpwt + e.MarginBounds.Left + 25
            e.Graphics.DrawString(CLabels.PackingSlip, fntTitle, System.Drawing.Brushes.Black, MarginLeft, MarginTop)

            Dim companyLogo() As Byte = AttributeCache.CompanyLogo
            If companyLogo IsNot Nothing Then
                Dim ms As MemoryStream = New MemoryStream(companyLogo)
                ms.Position = 0
                Dim myImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                e.Graphics.DrawImage(myImage, dpwt + 100, MarginTop, myImage.Width, myImage.Height)
            End If

            MarginTop = MarginTop + title_text_height
            MarginTop = MarginTop + text_height
            MarginTop = MarginTop + text_height
            MarginTop = MarginTop + text_height
            e.Graphics.DrawString(My.Settings.AccountName, fntSubHeading, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            MarginTop = MarginTop + text_height
            MarginTop = MarginTop + text_height
            e.Graphics.DrawString(Addresses.AddressString(dtCmpAdr, "", adrShipFrom, True), FontNormal, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            ' AddressLinesInString is read straight after each AddressString call, so it gives the
            ' height of that address in lines.
            MarginTop = MarginTop + (text_height * globals1.AddressLinesInString)
            MarginTop = MarginTop + (text_height)

            Dim txpos As Single = 85
            Dim txpos2 As Single = 95
            e.Graphics.DrawString("Date Shipped: ", FontBold, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            e.Graphics.DrawString(Now.ToString(settings.getDisplayDateformat()), FontSmall, System.Drawing.Brushes.Black, MarginLeft + txpos, MarginTop)

            e.Graphics.DrawString(lblShipMethod.Text & ": ", FontBold, System.Drawing.Brushes.Black, dpwt, MarginTop)
            e.Graphics.DrawString(Functions1.ShipMethods().Rows(cmbShipMethod.SelectedIndex).Item("ShipMethod"), FontSmall, System.Drawing.Brushes.Black, dpwt + txpos2, MarginTop)

            MarginTop = MarginTop + title_text_height
            e.Graphics.DrawString("Shipment No:", FontBold, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            e.Graphics.DrawString(ShippingRefNo.ToString, FontNormal, System.Drawing.Brushes.Black, MarginLeft + txpos, MarginTop)

            If txtTrackNo.Text.Length > 0 Then
                e.Graphics.DrawString(lblTrackingNo.Text & ": ", FontBold, System.Drawing.Brushes.Black, dpwt, MarginTop)
                e.Graphics.DrawString(txtTrackNo.Text, FontNormal, System.Drawing.Brushes.Black, dpwt + txpos2, MarginTop)
            End If

            MarginTop = MarginTop + (text_height * 2)
            e.Graphics.DrawLine(pencell, New System.Drawing.Point(e.MarginBounds.Left, MarginTop), New System.Drawing.Point(e.MarginBounds.Right, MarginTop))

            MarginTop = MarginTop + text_height
            e.Graphics.DrawString(lblShippingAdr.Text, fontItalic, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            e.Graphics.DrawString(lblInvoiceAdr.Text & " (" & m_AccountID.ToString() & ")", fontItalic, System.Drawing.Brushes.Black, dpwt, MarginTop)
            MarginTop = MarginTop + text_height
            Dim addstringL, addstringC As Integer
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_AccountName, adrShipTo, True), FontNormal, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            addstringL = globals1.AddressLinesInString
            e.Graphics.DrawString(Addresses.AddressString(dtToAdr, m_AccountName, adrInv, True), FontNormal, System.Drawing.Brushes.Black, dpwt, MarginTop)
            addstringC = globals1.AddressLinesInString
            ' The taller of the two side-by-side addresses decides how far down the next content
            ' starts.
            If addstringL >= addstringC Then
                MarginTop = MarginTop + (text_height * addstringL)
            Else
                MarginTop = MarginTop + (text_height * addstringC)
            End If

            MarginTop = MarginTop + text_height
        Else
            MarginTop = MarginTop + text_height
            e.Graphics.DrawString("Continuation: " & CLabels.PackingSlip() & " - " & m_AccountName & "  (" & m_AccountID.ToString() & ");  Ship No: " & ShippingRefNo, FontNormal, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            MarginTop = MarginTop + title_text_height
            MarginTop = MarginTop + text_height
            Dim pencell1 As New System.Drawing.Pen(System.Drawing.Color.DarkGray, 3.0F)
            e.Graphics.DrawLine(pencell1, New System.Drawing.Point(e.MarginBounds.Left, MarginTop), New System.Drawing.Point(e.MarginBounds.Right, MarginTop))
            MarginTop = MarginTop + title_text_height
            MarginTop = MarginTop + title_text_height
        End If
        'End: not first page

        Dim PgAlLimit As Integer
        Dim titleRowHeight As Single
        Dim m_totalvalue As Decimal
        ' Skipped on an extra page that holds only the summary, since lp already equals the row
        ' count there.
        If lp < m_dtStockLines.Rows.Count Then
            PrintAreaText.Y = MarginTop : PrintAreaText.X = MarginLeft
            Dim NewTitlePos As Boolean = False
            PrintAreaText.Width = calWidth + 20
            e.Graphics.DrawString("ItemNumber", FontBold, System.Drawing.Brushes.Black, PrintAreaText, formatter)
            ' The grey sub-labels under the headings (line, serial, lot) make the heading row two
            ' subheading lines tall.
            If chkDisplayLineNos.IsChecked = True Then
                e.Graphics.DrawString("Line No", FontNormal, System.Drawing.Brushes.Gray, PrintAreaText.X, MarginTop + title_text_height, formatter)
                NewTitlePos = True
            End If

            PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X
            PrintAreaText.Width = calWidth + 75
            e.Graphics.DrawString("Description", FontBold, System.Drawing.Brushes.Black, PrintAreaText, formatter)
            If m_SN Then
                e.Graphics.DrawString("Serial No", FontNormal, System.Drawing.Brushes.Gray, PrintAreaText.X, MarginTop + title_text_height, formatter)
                NewTitlePos = True
            End If

            PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X
            If m_ContractNo Then   'so allows for the client to type in irrelevant information into CustomerPO
                PrintAreaText.Width = calWidth
                e.Graphics.DrawString("Contract No", FontBold, System.Drawing.Brushes.Black, PrintAreaText, formatter)
                PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X

            End If
            PrintAreaText.Width = calWidth - 40
            e.Graphics.DrawString("Quantity", FontBold, System.Drawing.Brushes.Black, PrintAreaText, formatter_c)
            If m_LotNo Then
                PrintAreaText.Y = PrintAreaText.Y + title_text_height
                e.Graphics.DrawString("Lot No", FontNormal, System.Drawing.Brushes.Gray, PrintAreaText, formatter_c)
                NewTitlePos = True
                PrintAreaText.Y = PrintAreaText.Y - title_text_height

            End If

            PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X
            PrintAreaText.Width = calWidth - 30
            e.Graphics.DrawString("Unit", FontBold, System.Drawing.Brushes.Black, PrintAreaText, formatter_c)
            If NewTitlePos Then
                MarginTop = MarginTop + title_text_height * 2
                titleRowHeight = title_text_height * 2
            Else
                MarginTop = MarginTop + title_text_height
                titleRowHeight = title_text_height
            End If

            MarginLeft = e.MarginBounds.Left
            Dim FD_I As Integer = 0
            e.Graphics.DrawLine(pencell, New System.Drawing.Point(e.MarginBounds.Left, MarginTop), New System.Drawing.Point(e.MarginBounds.Right, MarginTop))
            MarginTop = MarginTop + text_height

            ' Lines that fit in the space left: floor((bottom − top − 35) / pglim); bottom 1000,
            ' top 400 and pglim 43 give floor(565 / 43) = 13.
            PgAlLimit = Fix((e.MarginBounds.Bottom - MarginTop - HeadingToTextSeperation) / pglim)

            ' Worked out once per print run, on its first page, from the row count and the heights
            ' of the first and later pages.
            If pt = 0 Then

                pt = PrintFunctions.getPagePTCountWithDifferentLengths(m_dtStockLines.Rows.Count, CDec(pglim), CDec(Barcodeheight), HeadingToTextSeperation, CDec(MarginTop), CDec(e.MarginBounds.Bottom), CDec(e.MarginBounds.Top + text_height + title_text_height + text_height + title_text_height * 2 + (titleRowHeight + text_height)))

            End If

            While FD_I < PgAlLimit


                PrintAreaText.X = MarginLeft
                PrintAreaText.Y = MarginTop

                ' Ends the loop early on a page that has room to spare.
                If lp = m_dtStockLines.Rows.Count Then Exit While

                PrintAreaText.Width = calWidth + 20
                e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("ItemNumber"), FontNormal, System.Drawing.Brushes.Black, PrintAreaText, formatter)
                If chkDisplayLineNos.IsChecked = True Then
                    e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("LineNo"), FontNormal, System.Drawing.Brushes.Gray, MarginLeft, MarginTop + title_text_height, formatter)
                End If
                PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X
                PrintAreaText.Width = calWidth + 75

                e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("Description"), FontNormal, System.Drawing.Brushes.Black, PrintAreaText, formatter)
                If m_SN Then
                    e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("SerialNo"), FontNormal, System.Drawing.Brushes.Black, PrintAreaText.X, MarginTop + title_text_height, formatter)

                End If
                PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X
                If m_ContractNo Then   'so allows for the client to type in irrelevant information into CustomerPO
                    PrintAreaText.Width = calWidth
                    e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("ContractNo"), FontNormal, System.Drawing.Brushes.Black, PrintAreaText, formatter)
                    PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X

                End If
                PrintAreaText.Width = calWidth - 40
                e.Graphics.DrawString(CDec(m_dtStockLines.Rows(lp).Item("Pick") / m_dtStockLines.Rows(lp).Item("uomMultiple")).ToString("N0"), FontNormal, System.Drawing.Brushes.Black, PrintAreaText, formatter_c)

                If m_LotNo Then
                    PrintAreaText.X = PrintAreaText.X - 30
                    PrintAreaText.Width = calWidth + 20
                    PrintAreaText.Y = PrintAreaText.Y + title_text_height
                    e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("LotNo").ToString, FontNormal, System.Drawing.Brushes.Black, PrintAreaText, formatter_c)
                    PrintAreaText.X = PrintAreaText.X + 30
                    PrintAreaText.Width = calWidth - 40
                    PrintAreaText.Y = PrintAreaText.Y - title_text_height

                End If
                PrintAreaText.X = PrintAreaText.Width + PrintAreaText.X
                PrintAreaText.Width = calWidth - 30
                e.Graphics.DrawString(m_dtStockLines.Rows(lp).Item("SaleUnit"), FontNormal, System.Drawing.Brushes.Black, PrintAreaText, formatter_c)


                ' Barcode choices: 1 item number, 2 contract number, 3 serial number, 4 the item's
                ' EAN when above zero. The barcode is drawn under the line, and the extra
                ' subheading height is added either before or after it so the spacing is the same
                ' with or without line numbers.
                If cmbBarCodeColumn.SelectedIndex > 0 Then
                    Dim wPrintBarcode As Boolean = False
                    If chkDisplayLineNos.IsChecked = True Then MarginTop = MarginTop + title_text_height

                    If cmbBarCodeColumn.SelectedIndex = 1 Then
                        BarcodeProfessional1.Code = m_dtStockLines.Rows(lp).Item("ItemNumber")
                        BarcodeProfessional1.Text = ""
                        wPrintBarcode = True

                    ElseIf cmbBarCodeColumn.SelectedIndex = 2 Then
                        If m_dtStockLines.Rows(lp).Item("ContractNo") <> "" Then
                            wPrintBarcode = True
                            BarcodeProfessional1.Code = m_dtStockLines.Rows(lp).Item("ContractNo")
                            BarcodeProfessional1.Text = ""
                            wPrintBarcode = True
                        End If
                    ElseIf cmbBarCodeColumn.SelectedIndex = 3 Then

                        If m_dtStockLines.Rows(lp).Item("SerialNo") <> "" Then

                            wPrintBarcode = True
                            BarcodeProfessional1.Code = m_dtStockLines.Rows(lp).Item("SerialNo")
                            BarcodeProfessional1.Text = ""
                            wPrintBarcode = True
                        End If

                    ElseIf cmbBarCodeColumn.SelectedIndex = 4 Then
                        ' Looks up the item header for each printed line in this mode.
                        Dim dtBarcodeT As New DataTable With {.MinimumCapacity = 1}
                        dtBarcodeT = Functions1.ItemHeader(m_dtStockLines.Rows(lp).Item("ItemNumber"), False)
                        If dtBarcodeT.Rows(0).Item("EAN") > 0 Then
                            wPrintBarcode = True
                            BarcodeProfessional1.Code = dtBarcodeT.Rows(0).Item("EAN")
                            BarcodeProfessional1.Text = ""
                            wPrintBarcode = True
                        End If


                    End If
                    If wPrintBarcode Then
                        Dim mv As New System.Drawing.PointF(MarginLeft, MarginTop + title_text_height)
                        BarcodeProfessional1.DrawOnCanvas(e.Graphics, mv)
                    End If


                    If chkDisplayLineNos.IsChecked = False Then MarginTop = MarginTop + title_text_height
                    MarginTop = MarginTop + pglim

                Else
                    MarginLeft = e.MarginBounds.Left
                    m_totalvalue = 0
                    MarginTop = MarginTop + pglim

                End If
                MarginLeft = e.MarginBounds.Left
                FD_I = FD_I + 1
                lp = lp + 1
            End While
        End If

        ' More pages follow while lines remain, or when all lines are done but less than the
        ' footer gap plus a barcode height is left; the summary then goes alone on an extra page.
        If lp < m_dtStockLines.Rows.Count Then
            e.HasMorePages = True

        Else
            If e.MarginBounds.Bottom - MarginTop < HeadingToTextSeperation + Barcodeheight Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If
        End If

        If e.HasMorePages = False Then
            ' put in the footer stuff with the line notes left and summary
            MarginLeft = e.MarginBounds.Left
            e.Graphics.DrawLine(pencell, New System.Drawing.Point(e.MarginBounds.Left, MarginTop), New System.Drawing.Point(e.MarginBounds.Right, MarginTop))
            MarginTop = MarginTop + text_height
            Dim additionalInfo As String = ""
            ' In barcode mode the summary also names the column the barcodes came from.
            If cmbBarCodeColumn.SelectedIndex > 0 Then additionalInfo = ";  Barcode: " & cmbBarCodeColumn.Text

            Dim numpallets As Decimal = CDec(txtPallets.Text)
            Dim numpacks As String = ""
            If numpallets > 0 Then numpacks = ";  " & lblPallets.Text & ": " & numpallets.ToString("N2")
            Dim GrossWts As Decimal = CDec(txtGrossWeight.Text)
            Dim GrossWeightText As String = ""
            If GrossWts > 0 Then GrossWeightText = ";  Gross Weight: " & GrossWts.ToString("N2") & My.Settings.MassUnit

            e.Graphics.DrawString("Lines: " & m_dtStockLines.Rows.Count.ToString & ";  " & lblPacks.Text & ": " & txtPacks.Text & numpacks & GrossWeightText & additionalInfo, FontNormal, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            MarginTop = MarginTop + text_height
            e.Graphics.DrawString("Customer PO: " & m_PO, FontNormal, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            MarginTop = MarginTop + text_height
            If txtGoodsType.Text.Length > 0 Then
                e.Graphics.DrawString(lblTypeOfGoods.Text & ": " & txtGoodsType.Text, FontNormal, System.Drawing.Brushes.Black, MarginLeft, MarginTop)
            End If

        End If

        ' Counted after drawing, so the footer shows this page's 1-based number out of pt.
        pc = pc + 1
        PrintFunctions.printStandardFooter(pc, pt, e)

    End Sub


    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim hovertext As TextBlock = DirectCast(e.Source(), TextBlock)
        hovertext.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim hovertext As TextBlock = DirectCast(e.Source(), TextBlock)
        hovertext.TextDecorations = Nothing
    End Sub

    ''' <summary>
    ''' The folder browser starts in the current folder when it exists; a new choice is shown at
    ''' once and saved on unload.
    ''' </summary>
    Private Sub MouseUp_DocumentFilePath(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim oDialog As New Forms.FolderBrowserDialog
        If My.Computer.FileSystem.DirectoryExists(filepath) Then
            oDialog.SelectedPath = filepath
        End If
        If oDialog.ShowDialog() = Forms.DialogResult.OK Then
            filepath = oDialog.SelectedPath
            lblpdfFilepath.Text = filepath
        End If
    End Sub

    ''' <summary>
    ''' Opens the last PDF with its default program; failures to start are ignored.
    ''' </summary>
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Try
            Dim Proc As New Process
            Dim psInfo As New ProcessStartInfo(fullPath)
            Proc.StartInfo = psInfo
            Proc.Start()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Validates the addresses and their e-mail addresses, then sends the file at fullPath, the
    ''' most recently written PDF.
    ''' </summary>
    Private Sub btneMail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If validateAddresses(True) = False Then Exit Sub
        emailUsingProgressBar()

    End Sub

    ''' <summary>
    ''' The bar has four steps: the first three advance 100 ms apart before the send, and the last
    ''' one after it; the bar is hidden again when done.
    ''' </summary>
    Private Sub emailUsingProgressBar()
        ProgressBar1.Visibility = Windows.Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 3
        ProgressBar1.Value = 0
        Dim I As Integer
        For I = 0 To 2
            IncrementProgressBar()
            System.Threading.Thread.Sleep(100)
        Next
        eMailSend(True)
        IncrementProgressBar()
        ProgressBar1.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Checks the dispatch (sender) and ship-to (recipient) e-mail addresses with the same type
    ''' number as the address checks, returning False when they fail. When sending, the status label
    ''' shows the started text and is then replaced by the text the send returns. Both indices must
    ''' be valid, which validateAddresses ensures before this is called.
    ''' </summary>
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean
        Dim fromNo As Integer = adrShipFrom
        Dim invNo As Integer = adrShipTo

        If Not emailer.ValidateEmail(dtCmpAdr.Rows(fromNo).Item("eMail").ToString, 4, dtToAdr.Rows(invNo).Item("eMail").ToString, m_AccountName, 4) Then Return False

        If sendDocument Then
            lblemailStatus.Text = pelrirex.Strings1.EmailStarted()
            lblemailStatus.Text = emailer.SetUpMessageAndSendShipping(fullPath, m_AccountName, dtToAdr.Rows(invNo).Item("Contact").ToString, dtToAdr.Rows(invNo).Item("eMail").ToString, CLabels.ShipNotification, dtCmpAdr.Rows(fromNo).Item("Contact").ToString, dtCmpAdr.Rows(fromNo).Item("eMail").ToString, dtCmpAdr.Rows(fromNo).Item("TelNo").ToString, ShippingRefNo)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Options are stored when the window unloads, so they come back on the next open.
    ''' </summary>
    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        saveKeys()
    End Sub
    ''' <summary>
    ''' Updates the existing key, or creates the key chain under Software and writes there. Booleans
    ''' and indices are stored as strings, which Page_Loaded converts back. Any registry error is
    ''' ignored.
    ''' </summary>
    Private Sub saveKeys()
        Try
            Dim RegistryKey As Microsoft.Win32.RegistryKey
            Dim RegistryKey1 As Microsoft.Win32.RegistryKey
            Dim RegistryKey2 As Microsoft.Win32.RegistryKey
            Dim RegistryKey3 As Microsoft.Win32.RegistryKey
            RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
            If RegistryKey IsNot Nothing Then
                RegistryKey.SetValue("Position", cmbPrintAcrobat.SelectedIndex.ToString)
                RegistryKey.SetValue("filepath", filepath)
                RegistryKey.SetValue("Copies", NumericPrintCopies.Text)
                RegistryKey.SetValue("Labels", chkIncludeAddressLabels.IsChecked.ToString)
                RegistryKey.SetValue("email", chkEMail.IsChecked.ToString)
                RegistryKey.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                RegistryKey.SetValue("goodstype", txtGoodsType.Text)
                RegistryKey.SetValue("cmbBarCodeColumn", cmbBarCodeColumn.SelectedIndex.ToString)
                RegistryKey.Close()
            Else
                RegistryKey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)
                RegistryKey2 = RegistryKey1.CreateSubKey("Beltevex")
                RegistryKey3 = RegistryKey2.CreateSubKey(Me.Name)
                RegistryKey3.SetValue("Position", cmbPrintAcrobat.SelectedIndex.ToString)
                RegistryKey3.SetValue("filepath", filepath)
                RegistryKey3.SetValue("Copies", NumericPrintCopies.Text)
                RegistryKey3.SetValue("Labels", chkIncludeAddressLabels.IsChecked.ToString)
                RegistryKey3.SetValue("email", chkEMail.IsChecked.ToString)
                RegistryKey3.SetValue("lineno", chkDisplayLineNos.IsChecked.ToString)
                RegistryKey3.SetValue("goodstype", txtGoodsType.Text)
                RegistryKey3.SetValue("cmbBarCodeColumn", cmbBarCodeColumn.SelectedIndex.ToString)
                RegistryKey3.Close()
                RegistryKey2.Close()
                RegistryKey1.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
