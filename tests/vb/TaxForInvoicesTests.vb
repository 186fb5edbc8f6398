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
        codes.Rows.Add(1, "V20", 20D, True, False)
        codes.Rows.Add(2, "L5", 5D, False, True)
        Dim items As DataTable = codes.Clone()
        items.Columns.Add("ItemNumber")
        items.Rows.Add(9, "Z", 0D, False, False, "BOOK")
        tfi.dsTaxIndex.Tables.AddRange({location, codes, items})

        Dim lines As New DataTable
        lines.Columns.Add("ItemNumber")
        lines.Columns.Add("UnitPrice", GetType(Decimal))
        lines.Columns.Add("Quantity", GetType(Decimal))
        lines.Rows.Add("BOLT", 50D, 2D)
        lines.Rows.Add("BOOK", 30D, 1D)

        ' Pool 100 with shipping 10 at 20% gives 22; 5% on 100 + 22 gives 6.10; BOOK's 0% gives 0.
        Assert.Equal(28.1D, tfi.setTaxesInvoiceLines(lines, 10D, 0D, "£"))
        Assert.Equal("V20", lines.Rows(0)("TaxCode"))
        Assert.Equal("Z", lines.Rows(1)("TaxCode"))
        Assert.Equal(30D, CDec(tfi.dtCodesSetUp.Select("TaxCodeID = 9")(0)("Taxable")))
        Assert.Equal(122D, CDec(tfi.dtCodesSetUp.Select("TaxCodeID = 2")(0)("Taxable")))

        ' A bank entry's net value is taxed by the location codes alone: 20 and 5% of 120.
        Assert.Equal(26D, tfi.setTaxesNetValue(100D, 0D, "£"))
    End Sub

End Class
