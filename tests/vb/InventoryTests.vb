Imports System.ComponentModel
Imports System.IO
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Xunit
Imports valrevio

' Inventory: item images come from the catalogue's image location through the client's cache,
' the stores location label dialog opens on its designer resources, and the procedures behind
' the inventory screens return the columns those screens read.
Public Class InventoryTests

    <Fact>
    Public Sub ItemImageIsFetchedOnceIntoTheClientCache()
        Dim server As String = Path.Combine(Path.GetTempPath(), "inv_img_" & Guid.NewGuid.ToString("N"))
        Dim cache As String = server & "_cache"
        Directory.CreateDirectory(server)
        Dim s = valrevio.My.MySettings.Default
        Dim oldCache As String = ImageCache.AppCacheDirectory
        Try
            s.ImageCacheOnClient = True
            ImageCache.AppCacheDirectory = cache
            Dim source As String = Path.Combine(server, "bolt_m8.png")
            File.WriteAllBytes(source, {1, 2, 3})
            Dim url As String = New Uri(source).ToString

            Dim cached As String = ImageCache.FromUrl(url)
            Assert.Equal(Path.Combine(cache, "bolt_m8.png"), cached)
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(cached))

            ' A second view of the image reads the local copy, even when the server has lost it.
            File.Delete(source)
            Assert.Equal(cached, ImageCache.FromUrl(url))

            s.ImageCacheOnClient = False
            Assert.Equal(url, ImageCache.FromUrl(url))
        Finally
            s.Reload()
            ImageCache.AppCacheDirectory = oldCache
            Directory.Delete(server, True)
            If Directory.Exists(cache) Then Directory.Delete(cache, True)
        End Try
    End Sub

    <Fact>
    Public Sub LocationLabelDialogFindsItsDesignerResources()
        ' InitializeComponent reads the form icon this way; without the form's resource set it
        ' throws MissingManifestResourceException and the dialog never opens.
        Dim resources As New ComponentResourceManager(GetType(frmStoresLocPrintDLG))
        Assert.Null(resources.GetObject("$this.Icon"))
    End Sub

    <Fact>
    Public Sub ProceduresReturnTheColumnsTheInventoryScreensRead()
        ' Per result set, the columns ItemDetailsPage's order lists and BomItemPage bind or read.
        Dim reads As New Dictionary(Of String, String()()) From {
            {"inv_order_details", {({"JobNoID", "LineNo", "Date", "Required", "OrderQty", "OnOrder", "Type", "Status", "AccountNo"}),
                                   ({"JobNoID", "LineNo", "DateRaised", "Completed", "Quantity", "OnOrder", "StockOrderX"})}},
            {"inv_order_details2", {({"WorkOrderID", "LineNo", "AccountNo", "Name", "Date", "Required", "OrderQty", "Status", "QuantitySKU"}),
                                    ({"WorkOrderID", "LineNo", "AccountNo", "DateRaised", "Completed", "QuantitySKU", "OnOrder"})}},
            {"bm_basic", {({"Depth", "ItemNumber", "Description", "Unit", "Level", "Quantity", "Total", "UnitValue", "ParentItem", "Path", "LastUpdated"})}},
            {"bm_childitems", {({"Depth", "ItemNumber", "Description", "Unit", "Level", "Quantity", "Total", "UnitValue", "ParentItem", "Path", "LastUpdated"})}}}
        Dim procs = SqlScriptTests.Statements("database_scripts", "procedures").OfType(Of CreateProcedureStatement).ToDictionary(
            Function(p) p.ProcedureReference.Name.BaseIdentifier.Value, Function(p) ResultSets(p), StringComparer.OrdinalIgnoreCase)
        For Each r In reads
            Assert.Equal(r.Value.Length, procs(r.Key).Count)
            For n = 0 To r.Value.Length - 1
                Assert.Empty(r.Value(n).Except(procs(r.Key)(n), StringComparer.OrdinalIgnoreCase).Select(Function(c) r.Key & " result " & n & ": " & c))
            Next
        Next
        ' StockValuationPage heads two columns, the grouping and its value.
        For Each name In {"inv_rpt_av", "inv_rpt_fi", "inv_rpt_li"}
            Assert.Equal({"Summary", "Value"}, procs(name).Single())
        Next
    End Sub

    ' The column names of each result set a procedure's body returns, in order.
    Private Shared Function ResultSets(proc As CreateProcedureStatement) As List(Of List(Of String))
        Dim body = proc.StatementList.Statements.SelectMany(Function(s) If(TypeOf s Is BeginEndBlockStatement, DirectCast(s, BeginEndBlockStatement).StatementList.Statements.Cast(Of TSqlStatement), {s}))
        Dim sets As New List(Of List(Of String))
        For Each sel In body.OfType(Of SelectStatement)
            Dim spec = TryCast(sel.QueryExpression, QuerySpecification)
            If spec Is Nothing OrElse sel.Into IsNot Nothing OrElse spec.SelectElements.OfType(Of SelectSetVariable).Any() Then Continue For
            sets.Add(spec.SelectElements.OfType(Of SelectScalarExpression).Select(
                Function(e) If(e.ColumnName?.Value, TryCast(e.Expression, ColumnReferenceExpression)?.MultiPartIdentifier.Identifiers.Last().Value)).ToList())
        Next
        Return sets
    End Function

End Class
