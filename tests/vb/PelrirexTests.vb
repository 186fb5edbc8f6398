Imports Xunit
Imports pelrirex

Public Class PelrirexTests

    <Fact>
    Public Sub WrappersReadTheirEmbeddedResources()
        ' The wrappers format their arguments into the resource text; RecordsFound keeps two
        ' spaces after the colon.
        Assert.Equal("Records found:  12", Strings1.RecordsFound(12))
        Assert.Equal("Customer - Record updated", Strings1.RecordUpdated("Customer"))
        Assert.Equal("Line update", Strings1.LineUpdate())
        Assert.Equal("Sales Journal", StringsA.JRNNameSales())
        Assert.Equal("Enter item number", StringsCue.EnterItemNumber())
        Assert.Equal("Close", StringsBtn.Close)
    End Sub

    <Fact>
    Public Sub JournalAbbreviationsAreTheValuesTheDataLayerMatches()
        ' The abbreviations are pinned to these exact lower-case values, so a resource edit that
        ' changes one fails here.
        Assert.Equal("sj", StringsA.JRNNameSalesAbrv())
        Assert.Equal("pj", StringsA.JRNNamePurchasingAbrv())
        Assert.Equal("cn", StringsA.JRNNameCreditNotesAbrv())
        Assert.Equal("dn", StringsA.JRNNameDebitNotesAbrv())
    End Sub

    <Fact>
    Public Sub ErrorMessagesJoinNameMessageAndDetail()
        Assert.Equal("Customers - Unable to load List", StringsE.UnableToLoad("Customers", "List"))
        Assert.Equal("Customers - Unable to print", StringsE.UnableToPrint("Customers"))
        ' With an empty detail the message stands alone, with no name and no dash in front of it.
        Assert.Equal("Unable to save transaction", StringsE.UnableToSaveTransaction(""))
    End Sub
End Class
