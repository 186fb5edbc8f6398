' Backs a WPF page that builds an order status document, opens it and e-mails it to the customer.
' Both buttons first run validateAddresses, which loads the company shipping address and the
' customer primary address into shared tables and indexes and checks both e-mail addresses.
' eMailSend reads those same tables and indexes, so it must run after that validation. getDocPlus
' refreshes the page data from the sales service according to the combo selection.
Imports mireto._Globals
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Input
Imports gartara
Imports pelrirex
Imports cs_functions

Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Holds the company addresses from the attribute cache. eMailSend takes its sender row from
    ''' this table at _fromAddressIndex.
    ''' </summary>
    Private _companyAddressTable As DataTable
    Private m_accountiD As Integer


    ' This procedure opens the document file with its associated program
    Private Sub MouseUp_HyperLinkPDF(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Checking first means a missing file gives a plain message instead of an error from
        ' starting the process.
        If My.Computer.FileSystem.FileExists(fullPath) = False Then
            MessageBox.Show("File not found", "Order Status", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Try
            Dim info As ProcessStartInfo
            Dim proc As New Process()
            info = New ProcessStartInfo(fullPath)
            proc.StartInfo = info
            proc.Start()
        Catch ex As Exception
            MessageBox.Show("Unable to open file with error: " & ex.ToString, Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End Try
    End Sub
    Private Function validateAddresses() As Boolean
        If loadCompanyAddress1() = False Then
            Return False
        End If
        If loadAddr() = False Then
            Return False
        End If
        ' Passing False runs only the index checks and e-mail validation, so nothing is sent
        ' during validation.
        Return eMailSend(False)

    End Function
    Private Function getDocPlus() As Boolean
        Try
            Dim cdis As DocumentEnums.CatalogDisplay

            ' Index 0 returns True at once without calling the service, which leaves m_dtData and
            ' dtSpec unchanged. Index 1 asks for services, and any other index asks for stages.
            If cmbOrderStatusSelect.SelectedIndex = 0 Then
                cdis = DocumentEnums.CatalogDisplay.Items
                Return True
            ElseIf cmbOrderStatusSelect.SelectedIndex = 1 Then
                cdis = DocumentEnums.CatalogDisplay.Services
            Else
                cdis = DocumentEnums.CatalogDisplay.Stages
            End If

            Me.Cursor = Cursors.Wait
            Dim dsData As DataSet
            Dim salesChannel As gartara.ISales = globals3.ChannelFactoryS.CreateChannel()
            ' Sends the current data with the chosen display mode and user. The first returned
            ' table then replaces m_dtData.
            dsData = salesChannel.QuotationAddToDoc(m_dtData, cdis, My.Settings.UserID, m_UserS).Copy
            CType(salesChannel, System.ServiceModel.Channels.IChannel).Close()
            m_dtData = dsData.Tables(0).Copy

            ' Only the stage view reads a second table. For services, dtSpec is emptied so stage
            ' rows from an earlier call are not kept.
            If cmbOrderStatusSelect.SelectedIndex = 2 Then ' particular stage is selected
                dtSpec = dsData.Tables(1).Copy
            Else
                dtSpec.Clear()
            End If
            Me.Cursor = Cursors.Arrow
        Catch ex As Exception
            Dim msg As String = Title & " , Error  - unable to get DocPlus   "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Sub btnPDFOrderStatus_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' An empty data table stops the run before any address or document work. Addresses are
        ' validated before the PDF is built, so a missing address ends the run early.
        If m_dtData.Rows.Count = 0 Then Return

        If validateAddresses() = False Then
            Return
        End If

        If OrderStatusPDF() = False Then
            Return
        End If
        If chkAlwaysEmail.IsChecked = True Then
            emailUsingProgressBar()
        End If

    End Sub
    Private Sub btneMail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If validateAddresses() = False Then
            Return
        End If
        emailUsingProgressBar()

    End Sub
    Private Sub emailUsingProgressBar()

        'show progress bar 
        ProgressBar1.Visibility = Visibility.Visible
        ProgressBar1.IsIndeterminate = False
        ProgressBar1.Minimum = 0
        ' A maximum of 4 matches the four IncrementProgressBar calls: three paced 200 ms apart
        ' before sending and one after.
        ProgressBar1.Maximum = 4
        ProgressBar1.Value = 0

        For LoopIndex As Integer = 0 To 2
            IncrementProgressBar()
            System.Threading.Thread.Sleep(200)
        Next

        ' send document in email
        eMailSend(True)
        IncrementProgressBar()

        'turn off progess bar
        ProgressBar1.Visibility = Visibility.Hidden

    End Sub
    Private Function eMailSend(ByVal sendDocument As Boolean) As Boolean

        ' An index of -1 means getIndex found no address of the wanted type.
        If _toAddressIndex = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(txtAccountName.Text, ReportEnums.AddressTypes.Primary), Title, MessageBoxButton.OK)
            Return False
        End If
        If _fromAddressIndex = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.Shipping), Title, MessageBoxButton.OK)
            Return False
        End If

        ' A False result from the e-mail validation ends the method here without sending.
        If emailer.ValidateEmail(_companyAddressTable.Rows(_fromAddressIndex).Item("eMail").ToString, ReportEnums.AddressTypes.Shipping, _toAddressTable.Rows(_toAddressIndex).Item("eMail").ToString, txtAccountName.Text, ReportEnums.AddressTypes.Primary) = False Then Return False
        If sendDocument = True Then
            lblStatus.Text = Strings1.EmailStarted()
            ' Sends the document at fullPath from the company shipping contact to the customer
            ' primary contact. The returned text replaces the started message in lblStatus.
            Dim msg As String = emailer.SetUpMessageAndSend(fullPath, txtAccountName.Text, _toAddressTable.Rows(_toAddressIndex).Item("Contact").ToString, _toAddressTable.Rows(_toAddressIndex).Item("eMail").ToString, CLabels.SalesOrderStatus(), _companyAddressTable.Rows(_fromAddressIndex).Item("Contact").ToString, _companyAddressTable.Rows(_fromAddressIndex).Item("eMail").ToString, _companyAddressTable.Rows(_fromAddressIndex).Item("TelNo").ToString)
            lblStatus.Text = msg
        End If
        Return True

    End Function

    Private Function loadCompanyAddress1() As Boolean
        'load company addresses
        _companyAddressTable = AttributeCache.CompanyAddresses()
        _fromAddressIndex = Addresses.getIndex(_companyAddressTable, ReportEnums.AddressTypes.Shipping)
        If _fromAddressIndex = -1 Then
            MessageBox.Show(Addresses.FromAddressNoFound(ReportEnums.AddressTypes.Shipping), Strings1.DocumentSetup(), MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return True
    End Function
    Private Function loadAddr() As Boolean
        ' Loads the addresses of customer m_accountiD through the no-cache loader rather than the
        ' attribute cache used for company addresses.
        _toAddressTable = Addresses.loadAddressNoCacheDB(ReportEnums.AddressEntities.Customer, m_accountiD)
        _toAddressIndex = Addresses.getIndex(_toAddressTable, ReportEnums.AddressTypes.Primary)
        If _toAddressIndex = -1 Then
            MessageBox.Show(Addresses.ToAddressNoFound(txtAccountName.Text, ReportEnums.AddressTypes.Primary), Strings1.DocumentSetup(), MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return True
    End Function

End Class
