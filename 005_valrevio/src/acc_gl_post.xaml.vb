' Shows which primary journals still hold unposted totals and lets the user post them all to the
' ledger in one pass. On load it fills the status bar and caches two status images. It then asks
' the accounts service for a summary table and splits the rows by TypeID into two list views,
' tagging each row with one of those images. While scanning the rows, it sets per-journal flags
' that the transfer button later reads to decide which posts to run. Option Compare Text makes
' every string "=" here case-insensitive, so codes like "SALES" or "sales" match alike.
Option Compare Text
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.ServiceModel
Imports pelrirex
Imports gartara.ReportEnums
#End Region
Public Class AccGlPostPage
    Private lf As Int32
    ''' <summary>
    ''' One shared image instance is placed in every posted row's Status cell rather than a new
    ''' image per row.
    ''' </summary>
    Dim bmpOK As New BitmapImage
    Dim bmpNotPosted As New BitmapImage
    ''' <summary>
    ''' Set by trialBalSheetLedgerPost from the server summary and read by the post functions. They
    ''' are reset on every reload, so they always reflect the latest summary.
    ''' </summary>
    Dim postSJ As Boolean, postPJ As Boolean, postSJR As Boolean, postPJR As Boolean, postPrePay As Boolean

#Region "Page Level Code"
    ''' <summary>
    ''' statBarSettings must run first so both images are initialised before trialBalSheetLedgerPost
    ''' assigns them into the rows.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        statBarSettings()
        trialBalSheetLedgerPost() 'check if there are any unposted journals
        lvJr.SelectedIndex = -1
        e.Handled = True
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim fe As New ManualWindow(UserManual.AccountsIndex, Me.WindowTitle)
        fe.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        fe.Show()
    End Sub
    ''' <summary>
    ''' Shuts down the whole application, not just this page.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            My.Application.Shutdown()
        Catch ex As Exception
            Dim sTitle As String = Me.Title & " , Error  - unable to close "
            ErrorLog.WriteMsg(sTitle, ex, False)
        End Try
    End Sub
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub
    Private Sub mnuAdminHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub mnuAdminAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fa As New frmAbout
        fa.Show()
    End Sub
    Private Sub statBarSettings()
        Try
            lblStatusUser.Text = "User: " & My.Settings.UserName & " - " & UserRolesCache.Name(My.Settings.RoleID)
            lblStatusUser.ToolTip = "Current User"
            txtHostName.Text = My.Settings.ipAddress.ToString & " " & My.Settings.hostName.ToString

            ' A BitmapImage cannot go through BeginInit again once initialised, so the UriSource
            ' check lets this method be called repeatedly without throwing.
            If bmpOK.UriSource Is Nothing Then  'load only once : this image will be reused in the form
                bmpOK.BeginInit()
                bmpOK.UriSource = New System.Uri(filepaths.PostedImageURI)
                bmpOK.EndInit()
            End If
            If bmpNotPosted.UriSource Is Nothing Then  'load only once : this image will be reused in the form
                bmpNotPosted.BeginInit()
                bmpNotPosted.UriSource = New System.Uri(filepaths.NotPostedImageURI)
                bmpNotPosted.EndInit()
            End If
        Catch ex As Exception
            Dim sTitle As String = Me.Title & "  Error - unable to apply settngs  "
            ErrorLog.WriteMsg(sTitle, ex, False)
        End Try
    End Sub
    Private Sub trialBalSheetLedgerPost()
        Try
            Dim dsPo As New DataSet
            Dim count As Int32
            Dim isPosted As Boolean
            ' A fresh channel is opened for this single call and closed at once. If the service
            ' call throws, Close is skipped and the catch below only logs the error.
            Dim foc As gartara.IAccounts = ChannelFactoryA.CreateChannel
            dsPo = foc.trialBalSheetLedgerPost1(My.Settings.UserID, m_UserS)
            CType(foc, ICommunicationObject).Close()

            dsPo.Tables(0).Columns("Code").ColumnMapping = MappingType.Hidden
            dsPo.Tables(0).Columns("TypeID").ColumnMapping = MappingType.Hidden
            ' Status is a client-side column holding the image object that the list views display
            ' per row.
            dsPo.Tables(0).Columns.Add("Status", GetType(BitmapImage))

            ' Clearing every flag first means a reload after a successful post no longer schedules
            ' journals the server now reports as zero.
            postSJ = False : postPJ = False : postSJR = False : postPJR = False : postPrePay = False
            isPosted = False
            For count = 0 To dsPo.Tables(0).Rows.Count - 1
                ' Only an exact zero counts as posted, and any other total gets the not-posted
                ' image. The flags below need a positive total, so a CRN row of -5 shows
                ' not-posted but leaves postSJR False.
                If dsPo.Tables(0).Rows(count)("SummaryTotal") = 0 Then
                    dsPo.Tables(0).Rows(count)("Status") = bmpOK
                Else
                    dsPo.Tables(0).Rows(count)("Status") = bmpNotPosted
                End If
                If dsPo.Tables(0).Rows(count)("Code") = "SALES" And dsPo.Tables(0).Rows(count)("SummaryTotal") > 0 Then
                    postSJ = True : isPosted = True
                End If
                If dsPo.Tables(0).Rows(count)("Code") = "PURCHASING" And dsPo.Tables(0).Rows(count)("SummaryTotal") > 0 Then
                    postPJ = True : isPosted = True
                End If
                ' DBN (debit notes) drives the purchasing-returns post and CRN (credit notes)
                ' drives the sales-returns post, matching the status labels used in
                ' btnTransferPayments_Click.
                If dsPo.Tables(0).Rows(count)("Code") = "DBN" And dsPo.Tables(0).Rows(count)("SummaryTotal") > 0 Then
                    postPJR = True : isPosted = True
                End If
                If dsPo.Tables(0).Rows(count)("Code") = "CRN" And dsPo.Tables(0).Rows(count)("SummaryTotal") > 0 Then
                    postSJR = True : isPosted = True
                End If
                If dsPo.Tables(0).Rows(count)("Code") = "CASHSALES" And dsPo.Tables(0).Rows(count)("SummaryTotal") > 0 Then
                    postPrePay = True : isPosted = True
                End If
            Next
            ' The transfer button is enabled only when at least one known code has a positive
            ' total. Otherwise it is disabled and shown with the grey icon.
            If isPosted Then
                btnBalancePayment.IsEnabled = True
                imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString("pack://application:,,,/pelrirex;component/images/favourites.png"), ImageSource)
            Else
                btnBalancePayment.IsEnabled = False
                imgbtnBalancePayment.Source = TryCast(New ImageSourceConverter().ConvertFromString("pack://application:,,,/pelrirex;component/images/favourites_grey.png"), ImageSource)
            End If
            txtTransferPrimaryJournals.Text = "Transfer Primary Journals "

            ' TypeID 1 rows go to the primary-journal list and TypeID 2 rows to the second list.
            ' CopyToDataTable throws when the filter matches no rows, in which case the catch logs
            ' it and the remaining binding is skipped.
            lvJr.DataContext = dsPo.Tables(0).Select("TypeID=1").CopyToDataTable.DefaultView
            lvJr2.DataContext = dsPo.Tables(0).Select("TypeID=2").CopyToDataTable.DefaultView
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

    End Sub
    Private Sub lvJr_SelectionChanged(ByVal Sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    Private Sub lv1_SelectionChanged(ByVal Sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The clicked TextBlock's Tag holds the row's journal code. SALES and PURCHASING open
    ''' transaction pages, CRN and DBN open record pages for the sales or purchase ledger, and any
    ''' other tag opens the prepayments page.
    ''' </summary>
    Private Sub HyperLinklvJournal_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim txtblk As TextBlock = CType(e.Source, TextBlock)
        Dim selectedJournal As String = txtblk.Tag
        If selectedJournal = "SALES" Then
            Me.NavigationService.Navigate(New JournalTransactionPage("SL"), True)
        ElseIf selectedJournal = "PURCHASING" Then
            Me.NavigationService.Navigate(New JournalTransactionPage("PL"), True)
        ElseIf selectedJournal = "CRN" Then
            Me.NavigationService.Navigate(New JournalRecordsPage("SL"), True)
        ElseIf selectedJournal = "DBN" Then
            Me.NavigationService.Navigate(New JournalRecordsPage("PL"), True)
        Else
            Me.NavigationService.Navigate(New PrePaymentsPage(), True)
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Only the SVCR and SPROMO tags navigate. Any other tag is marked handled and does nothing.
    ''' </summary>
    Private Sub HyperLinklvJournal2_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim txtblk As TextBlock = CType(e.Source, TextBlock)
        Dim selectedJournal As String = txtblk.Tag
        If selectedJournal = "SVCR" Then
            Me.NavigationService.Navigate(New SalesVouchersPage(0), True)
        ElseIf selectedJournal = "SPROMO" Then
            Me.NavigationService.Navigate(New DeliveriesReportPage(0), True)
        End If
        e.Handled = True
    End Sub
    Private Sub MouseEnter_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtblk As TextBlock = CType(e.Source, TextBlock)
        txtblk.TextDecorations = Windows.TextDecorations.Underline
    End Sub
    Private Sub MouseLeave_HyperLinkUnderline(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim txtblk As TextBlock = CType(e.Source, TextBlock)
        txtblk.TextDecorations = Nothing
    End Sub
    Private Sub saveIndexes(ByVal AccountID As Int32)
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Posts run in a fixed order: sales, credit notes, purchasing, debit notes, then prepayments.
    ''' The first failure writes its journal name to the status bar and stops the chain, so later
    ''' journals stay unposted. The summary is reloaded only when every step succeeds.
    ''' </summary>
    Private Sub btnTransferPayments_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not postSales() Then
            lblStatusUser.Text = StringsA.JRNNameSales & " - " & StringsE.TrnFailedAtServer
            Exit Sub
        End If
        If Not postSalesReturns() Then
            lblStatusUser.Text = StringsA.JRNNameCreditNotes & " - " & StringsE.TrnFailedAtServer
            Exit Sub
        End If
        If Not postPurchasing() Then
            lblStatusUser.Text = StringsA.JRNNamePurchasing & " - " & StringsE.TrnFailedAtServer
            Exit Sub
        End If
        If Not postPurchasingReturns() Then
            lblStatusUser.Text = StringsA.JRNNameDebitNotes & " - " & StringsE.TrnFailedAtServer
            Exit Sub
        End If
        If Not autoTransferPayments() Then Exit Sub
        'now lets reload for again to read unposted entries
        trialBalSheetLedgerPost()
    End Sub
    ''' <summary>
    ''' Returns True when postSJ is False so the chain continues. Otherwise it returns whatever the
    ''' JournalTrs post reports. These functions have no declared return type, so the caller applies
    ''' Not to an Object result.
    ''' </summary>
    Private Function postSales()
        If postSJ Then
            Dim jv As JournalTrs = New JournalTrs(True, journalName.tmx)
            Return jv.btnMakePayment_Click()
        End If
        Return True
    End Function
    Private Function postSalesReturns()
        If postSJR Then
            Dim jv As JournalTrs = New JournalTrs(True, journalName.tde)
            Return jv.btnMakePayment_Click()
        End If
        Return True
    End Function
    Private Function postPurchasing()
        If postPJ Then
            Dim jv As JournalTrs = New JournalTrs(True, journalName.tpi)
            Return jv.btnMakePayment_Click()
        End If
        Return True
    End Function
    Private Function postPurchasingReturns()
        If postPJR Then
            Dim jv As JournalTrs = New JournalTrs(True, journalName.tpe)
            Return jv.btnMakePayment_Click()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Needs the company-settings permission before calling the sales service. It returns True when
    ''' there is nothing to post or when the server reports success, which lets the caller reload
    ''' the summary.
    ''' </summary>
    Private Function autoTransferPayments() As Boolean
        Try
            If postPrePay Then
                If Not UserPermissions.CompanySettingsUpdate() Then Return False
                Dim x As Int32, prtCall As gartara.ISales = ChannelFactoryS.CreateChannel
                x = prtCall.AutoPayUnpostedPrePayments(StringsA.JRNNamePrePayments, My.Settings.UserID, m_UserS)
                CType(prtCall, ICommunicationObject).Close()
                ' The server's result code is read as follows: 4 means no transfer records were
                ' found, and 0 to 98 means failure. Anything else, such as 99 or -1, falls through
                ' to success. For example, x = 4 shows the bank-link hint, x = 50 shows the
                ' generic failure, and x = 120 shows RecordUpdated.
                If x = 4 Then
                    lblStatusUser.Text = StringsA.JRNNamePrePayments & " - No Transfer records found. Check if bank accounts are linked to payment method"
                    Return False
                ElseIf x >= 0 And x < 99 Then
                    lblStatusUser.Text = StringsA.JRNNamePrePayments & " - " & StringsE.TrnFailedAtServer
                    Return False
                Else
                    lblStatusUser.Text = Strings1.RecordUpdated
                    Return True
                End If
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToUpdateRecord(Me.Title), ex, False)
            Return False
        End Try
        ' Reached when postPrePay is False, so a run with no prepayments still counts as
        ' successful.
        Return True

    End Function

#End Region

End Class
