Option Compare Text
Imports System.ServiceModel
Imports pelrirex

''' <summary>
''' The vouchers issued to one customer (with those open to any customer) or, with 0, all vouchers
''' (ISales.VoucherJournalLoad, filter 0); a voucher number is checked with ISales.VoucherVerify.
''' </summary>
Partial Public Class SalesVouchersPage
    Private m_AccountID As Integer

    Public Sub New(AccountID As Integer)
        InitializeComponent()
        m_AccountID = AccountID
    End Sub

    Protected Overrides Sub loadRecords()
        Try
            Dim gl As New gartara.serviceDataContracts.glData With {.fromDate = Now, .tillDate = Now}
            Dim channel As gartara.ISales = ChannelFactoryS.CreateChannel
            Dim dt As DataTable = channel.VoucherJournalLoad(gl, m_AccountID, 0, My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            showRecords(dt, dgVouchers, lblStatus)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>Shows the voucher's value, use and expiry, or that no voucher has the number.</summary>
    Private Sub verifyVoucher()
        Dim recordID As Long
        ' A number that does not parse as a Long, such as an empty box, letters or a value past
        ' the Long range, is reported as not found without calling the service.
        If Not Long.TryParse(txtVoucherNo.Text, recordID) Then
            lblStatus.Text = Strings1.RecordNotFound
            Exit Sub
        End If
        Try
            Dim channel As gartara.ISales = ChannelFactoryS.CreateChannel
            Dim dt As DataTable = channel.VoucherVerify(recordID, My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            ' An empty table means the service has no voucher with that number.
            If dt.Rows.Count = 0 Then
                lblStatus.Text = Strings1.RecordNotFound
            Else
                ' Only the first row is read, even if the service returns more than one.
                Dim r As DataRow = dt.Rows(0)
                ' N2 gives two decimals, so a value of 25 and a use of 7.5 read as 25.00 and 7.50.
                ' A DBNull in Value, Used or EffectiveTill makes its Convert call throw. The catch
                ' below then logs the error, and the status keeps its earlier text.
                lblStatus.Text = r("No").ToString & "  " & r("Description").ToString & "  value " & Convert.ToDecimal(r("Value")).ToString("N2") &
                    "  used " & Convert.ToDecimal(r("Used")).ToString("N2") & "  valid till " & Convert.ToDateTime(r("EffectiveTill")).ToString(settings.getDisplayDateformat)
            End If
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title, "Voucher"), ex, False)
        End Try
    End Sub

    Private Sub btnVerify_Click(sender As Object, e As RoutedEventArgs)
        verifyVoucher()
    End Sub

    Private Sub txtVoucherNo_KeyDown(sender As Object, e As Input.KeyEventArgs)
        ' Pressing Enter in the number box runs the same check as the Verify button.
        If e.Key = Input.Key.Enter Then verifyVoucher()
    End Sub
End Class
