Imports System.Globalization

''' <summary>
''' The nine boxes of VatReturnPage from one period's tax totals: rpTaxLocationsSummary with source
''' 999 for the sales ledger and for the purchase ledger, whose Taxable and Tax come as text. Tax
''' lines are stored positive whatever their source, so credit and debit notes, settlement discounts
''' and bad debts (TaxSource 32, 33, 34, 22 and 23) count against the invoices and other sales or
''' purchases. The program records no EC trade, so boxes 2, 8 and 9 are 0.
''' </summary>
Public Class VatReturnBoxes

    ''' <summary>One row a box, in box order: Box, Description, Amount.</summary>
    Public Shared Function Boxes(sales As DataTable, purchases As DataTable) As DataTable
        Dim outputTax As Decimal = Sum(sales, "Tax")
        Dim inputTax As Decimal = Sum(purchases, "Tax")
        Dim dt As New DataTable("VatReturn")
        dt.Columns.Add("Box", GetType(Integer))
        dt.Columns.Add("Description", GetType(String))
        dt.Columns.Add("Amount", GetType(Decimal))
        dt.Rows.Add(1, "VAT due on sales", outputTax)
        dt.Rows.Add(2, "VAT due on EC acquisitions", 0D)
        dt.Rows.Add(3, "Total VAT due", outputTax)
        dt.Rows.Add(4, "VAT reclaimed on purchases", inputTax)
        dt.Rows.Add(5, "Net VAT payable", outputTax - inputTax)
        dt.Rows.Add(6, "Total sales excluding VAT", Sum(sales, "Taxable"))
        dt.Rows.Add(7, "Total purchases excluding VAT", Sum(purchases, "Taxable"))
        dt.Rows.Add(8, "Total EC supplies excluding VAT", 0D)
        dt.Rows.Add(9, "Total EC acquisitions excluding VAT", 0D)
        Return dt
    End Function

    Private Shared Function Sum(dt As DataTable, column As String) As Decimal
        Dim total As Decimal = 0
        For Each r As DataRow In dt.Rows
            If IsDBNull(r(column)) Then Continue For
            Dim amount As Decimal = Convert.ToDecimal(r(column), CultureInfo.InvariantCulture)
            Select Case CInt(r("SourceID"))
                Case gartara.DocumentEnums.TaxSource.SalesCreditNote, gartara.DocumentEnums.TaxSource.SalesDiscount, gartara.DocumentEnums.TaxSource.SalesBadDebt,
                     gartara.DocumentEnums.TaxSource.PurchaseDebitNote, gartara.DocumentEnums.TaxSource.PurchaseDiscount
                    total -= amount
                Case Else
                    total += amount
            End Select
        Next
        Return total
    End Function

End Class
