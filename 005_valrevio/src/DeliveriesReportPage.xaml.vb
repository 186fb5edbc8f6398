Option Compare Text
Imports System.ServiceModel
Imports gartara
Imports pelrirex

''' <summary>
''' The journal of special (promotion) discounts given on deliveries, the SPROMO journal
''' (ISales.DiscountIndex: 2 every entry, 3 those not posted). The argument is a journal summary
''' filter: jrSummaryFilter.Unposted opens with the unposted entries, any other value with all.
''' </summary>
Partial Public Class DeliveriesReportPage

    Public Sub New(filterID As Integer)
        InitializeComponent()
        chkUnposted.IsChecked = (filterID = ReportEnums.jrSummaryFilter.Unposted)
    End Sub

    Protected Overrides Sub loadRecords()
        Try
            Dim gl As New serviceDataContracts.glData With {.fromDate = Now, .tillDate = Now}
            Dim channel As ISales = ChannelFactoryS.CreateChannel
            Dim dt As DataTable = channel.DiscountIndex(gl, If(chkUnposted.IsChecked, 3, 2), My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            showRecords(dt, dgJournal, lblStatus, "TransactionID")
            Dim total As Object = If(dt.Columns.Contains("Value"), dt.Compute("Sum(Value)", ""), DBNull.Value)
            txtTotal.Text = My.Settings.CurrencySymbol & If(IsDBNull(total), 0D, CDec(total)).ToString("N2")
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub
End Class
