Imports System.Data
Imports Xunit
Imports gartara

''' <summary>
''' Enum values the service branches on before it reaches SQL Server, sent under the client's names.
''' </summary>
Public Class EnumTests

    ' The order and quotation documents' first detail level: the service hands back the lines as
    ' they are, with no catalog text and without opening a connection.
    <Fact>
    Public Sub CatalogDisplayItemsReturnsTheLinesWithoutCatalogText()
        Dim lines As New DataTable("lines")
        lines.Columns.Add("ItemNumber", GetType(String))
        lines.Rows.Add("A100")
        Dim service As ISales = New DataLayerStore.ServiceType1()

        Dim ds As DataSet = service.QuotationAddToDoc(lines, DocumentEnums.CatalogDisplay.Items, 1, "")

        Assert.Same(lines, ds.Tables(0))
        Assert.False(lines.Columns.Contains("Catalog"))
    End Sub
End Class
