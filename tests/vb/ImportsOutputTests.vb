Imports Xunit

Public Class ImportsOutputTests

    <Fact>
    Public Sub SendMailPopupAnswersMapiFailureWhereMapi32CannotBeLoaded()
        Dim mapi As New valrevio.SendFileTo.MAPI
        mapi.AddRecipientTo("buyer@example.com")
        mapi.AddAttachment(IO.Path.Combine(IO.Path.GetTempPath(), "invoice.pdf"))
        mapi.AddAttachment("")
        Assert.Equal(2, mapi.SendMailPopup("Invoice 1001", "Our invoice is attached"))
    End Sub

    <Fact>
    Public Sub VatReturnBoxesNetNotesAgainstInvoicesAndLeaveTheEcBoxesAtZero()
        Dim sales = TaxSummary({"1000.00000", "200.00000", 3}, {"100.00000", "20.00000", 32}, {"50.00000", "10.00000", 31})
        Dim purchases = TaxSummary({"400.00000", "80.00000", 2}, {"150.00000", "30.00000", 22})
        Dim boxes = valrevio.VatReturnBoxes.Boxes(sales, purchases).Rows.Cast(Of Data.DataRow).Select(Function(r) CDec(r("Amount"))).ToArray()
        Assert.Equal({190D, 0D, 190D, 50D, 140D, 950D, 250D, 0D, 0D}, boxes)
    End Sub

    ' An account with no mail server row leaves the emailer unloaded, so no mail goes out to an
    ' empty host.
    <Fact>
    Public Sub EmailerWithNoMailServerRowIsNotLoaded()
        Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Attributes").Add("dtMailServerSettings", New Data.DataTable)
        Try
            Assert.False(New valrevio.emailer().SettingsLoaded)
        Finally
            valrevio.emailer.flushEmailServerSettings()
        End Try
    End Sub

    ' A journal whose total is zero builds no posting lines, so posting it sends nothing and
    ' returns False.
    <Fact>
    Public Sub VoucherAndDiscountJournalsWithNothingToPostReturnFalse()
        Assert.False(New valrevio.JournalTrs(False, gartara.ReportEnums.journalName.SalesVouchers).btnMakePayment_Click())
        Assert.False(New valrevio.JournalTrs(False, gartara.ReportEnums.journalName.SalesDiscounts).btnMakePayment_Click())
    End Sub

    ' Rows as rpTaxLocationsSummary with source 999 returns them: Taxable and Tax as text.
    Private Shared Function TaxSummary(ParamArray rows As Object()()) As Data.DataTable
        Dim dt As New Data.DataTable
        dt.Columns.Add("Taxable", GetType(String))
        dt.Columns.Add("Tax", GetType(String))
        dt.Columns.Add("SourceID", GetType(Integer))
        For Each r In rows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

End Class
