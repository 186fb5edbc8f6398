Imports Xunit
Imports valrevio

Public Class PrintFunctionsTests

    ' Rows start at 300 on a page whose printable area ends at 1000; with a 25 footer, 33 rows of
    ' 20 fit on a page.
    <Fact>
    Public Sub PageCountFollowsRowsThatFit()
        Assert.Equal(1, PrintFunctions.getPagePTCount(0, 20, 0, 25, 300, 1000))
        Assert.Equal(1, PrintFunctions.getPagePTCount(33, 20, 0, 25, 300, 1000))
        Assert.Equal(2, PrintFunctions.getPagePTCount(34, 20, 0, 25, 300, 1000))
    End Sub

    <Fact>
    Public Sub PageIsAddedWhenTheClosingBlockDoesNotFit()
        ' 60 rows leave 27 on page 2, ending at 840: 160 free under them.
        Assert.Equal(2, PrintFunctions.getPagePTCount(60, 20, 135, 25, 300, 1000))
        Assert.Equal(3, PrintFunctions.getPagePTCount(60, 20, 150, 25, 300, 1000))
    End Sub

    <Fact>
    Public Sub LaterPagesWithTheirOwnTopHoldMoreRows()
        ' Page 1 holds 33 rows, later pages starting at 100 hold 43.
        Assert.Equal(2, PrintFunctions.getPagePTCountWithDifferentLengths(76, 20, 0, 25, 300, 1000, 100))
        Assert.Equal(3, PrintFunctions.getPagePTCountWithDifferentLengths(77, 20, 0, 25, 300, 1000, 100))
    End Sub
End Class
