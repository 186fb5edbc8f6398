Imports System.Data
Imports Xunit
Imports valrevio

' An invoice's tax as the invoice, returns and bank entry screens work it out: lines whose item has
' its own tax code are taxed at that code's rate; the rest are pooled and taxed by the tax
' location's codes in order, a code marked TaxShipping adding the shipping charge and one marked
' Accum adding the tax of the codes before it.
Public Class TaxForInvoicesTests

    <Fact>
    Public Sub ItemCodesTaxTheirLinesAndLocationCodesCompoundOnThePool()
        Dim lines As DataTable = Nothing
        Dim tfi As taxForInvoices = NewInvoiceTaxes(lines, {9, "Z", 0D, False, False, "BOOK"},
                                                    {1, "V20", 20D, True, False}, {2, "L5", 5D, False, True})

        ' Pool 100 with shipping 10 at 20% gives 22; 5% on 100 + 22 gives 6.10; BOOK's 0% gives 0.
        Assert.Equal(28.1D, tfi.setTaxesInvoiceLines(lines, 10D, 0D, "£"))
        Assert.Equal("V20", lines.Rows(0)("TaxCode"))
        Assert.Equal("Z", lines.Rows(1)("TaxCode"))
        Assert.Equal(30D, CDec(tfi.dtCodesSetUp.Select("TaxCodeID = 9")(0)("Taxable")))
        Assert.Equal(122D, CDec(tfi.dtCodesSetUp.Select("TaxCodeID = 2")(0)("Taxable")))

        ' A bank entry's net value is taxed by the location codes alone: 20 and 5% of 120.
        Assert.Equal(26D, tfi.setTaxesNetValue(100D, 0D, "£"))
    End Sub

    <Fact>
    Public Sub AVoucherLowersTheTaxableBaseOfAnItemCodeSharedWithTheLocation()
        Dim lines As DataTable = Nothing
        Dim tfi As taxForInvoices = NewInvoiceTaxes(lines, {1, "V20", 20D, False, False, "BOOK"},
                                                    {1, "V20", 20D, False, False})

        ' A voucher of 10 takes its tax off code V20's row, so that row's Taxable goes down with
        ' it: the journal's base stays the tax at 20%.
        tfi.setTaxesInvoiceLines(lines, 0D, 10D, "£")
        Dim row As DataRow = tfi.dtCodesSetUp.Select("TaxCodeID = 1")(0)
        Assert.Equal(CDec(row("Tax")), CDec(row("Taxable")) * 0.2D)
    End Sub

    ' Tax location UK with the given location codes (TaxCodeID, TaxCode, TaxRate, TaxShipping,
    ' Accum) and one item code row for BOOK, and an invoice of BOLT 2 x 50 and BOOK 1 x 30.
    Private Shared Function NewInvoiceTaxes(ByRef lines As DataTable, itemCode As Object(),
                                            ParamArray locationCodes As Object()()) As taxForInvoices
        Dim tfi As New taxForInvoices
        Dim location As New DataTable
        location.Columns.Add("Code")
        location.Columns.Add("Name")
        location.Rows.Add("UK", "United Kingdom")
        Dim codes As New DataTable
        codes.Columns.Add("TaxCodeID", GetType(Integer))
        codes.Columns.Add("TaxCode")
        codes.Columns.Add("TaxRate", GetType(Decimal))
        codes.Columns.Add("TaxShipping", GetType(Boolean))
        codes.Columns.Add("Accum", GetType(Boolean))
        For Each code In locationCodes
            codes.Rows.Add(code)
        Next
        Dim items As DataTable = codes.Clone()
        items.Columns.Add("ItemNumber")
        items.Rows.Add(itemCode)
        tfi.dsTaxIndex.Tables.AddRange({location, codes, items})

        lines = New DataTable
        lines.Columns.Add("ItemNumber")
        lines.Columns.Add("UnitPrice", GetType(Decimal))
        lines.Columns.Add("Quantity", GetType(Decimal))
        lines.Rows.Add("BOLT", 50D, 2D)
        lines.Rows.Add("BOOK", 30D, 1D)
        Return tfi
    End Function

End Class
