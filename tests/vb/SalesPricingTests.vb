Imports System.Data
Imports Xunit
Imports valrevio

' Order entry prices a new line from the sale and contract prices of the item: the contract price
' (price type 0) when the customer has one, else a price of the customer's price type: the highest
' quantity break the line's quantity reaches, or the lowest break when it reaches none.
Public Class SalesPricingTests

    <Fact>
    Public Sub HighestBreakTheQuantityReachesIsTakenAndNoneGivesMinusOne()
        ' The columns oeGetPrices returns that the order entry reads.
        Dim dt As New DataTable
        dt.Columns.Add("PriceTypeID", GetType(Integer))
        dt.Columns.Add("UnitPrice", GetType(Decimal))
        dt.Columns.Add("MinQuantity", GetType(Integer))
        dt.Rows.Add(2, 9.5D, 1)
        dt.Rows.Add(0, 8D, 10)
        dt.Rows.Add(2, 9D, 50)
        ' Below its lowest break a type still gives that break, so order entry can offer to raise
        ' the quantity to it.
        Assert.Equal(1, Saleprices.getPriceIndex(dt, 0, 1))
        Assert.Equal(0, Saleprices.getPriceIndex(dt, 2, 49))
        Assert.Equal(2, Saleprices.getPriceIndex(dt, 2, 100))
        Assert.Equal(-1, Saleprices.getPriceIndex(dt, 3, 1))
        Assert.Equal(-1, Saleprices.getPriceIndex(New DataTable, 0, 1))
    End Sub
End Class
