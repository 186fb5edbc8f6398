Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Xunit

''' <summary>
''' The purchasing and production screens read their summaries, batch lists and the components
''' to issue by column name: the procedures behind them return those columns, and none of the
''' columns a screen adds to the table itself (DataColumnCollection.Add throws on a duplicate).
''' </summary>
Public Class PurchasingProductionTests

    <Fact>
    Public Sub ProceduresReturnWhatThePurchasingAndProductionScreensRead()
        ' Procedure name to the columns its screen reads. Each entry is removed once its procedure
        ' is checked, so a name the script never creates is left behind for the final assertion.
        Dim reads As New Dictionary(Of String, String()) From {
            {"su_act_sum", {"DeliveriesWeek", "DeliveriesMonth"}},
            {"su_act_sum2", {"AccountNo", "Name", "Net", "OpenValue", "Committed"}},
            {"po_ordersvalue_index", {"AccountNo", "Name", "Lines", "NetValue", "IsActive", "ShipMethod", "Code", "ShipMethodID", "AddressID", "dsLine"}},
            {"rpt_bght_load_ct", {"ItemNumber", "Net"}},
            {"sh_new_detail", {"ItemNumber", "uomMultiple", "StatusID", "NetWeight", "GrossWeight", "Volume", "JobNoID", "WorkOrderID", "LotID", "SerialID",
                                "isReserved", "LotReq", "SerReq", "LocationID", "PickID", "LineNo", "SalesOrderID", "UseName", "AccountName"}},
            {"mas_act_sum", {"ReceivedWeek", "ReceivedMonth"}},
            {"pln_act_sum", {"CompletedWeek", "CompletedMonth"}},
            {"rpt_pro_batch_load", {"BatchID", "JobNoID"}},
            {"rpt_comp_batch_load", {"BatchID", "JobNoID"}},
            {"pln_resrv_lines_load", {"LineNo", "ItemNumber", "Description", "Status", "Depth", "Pick", "PickID", "OnOrder", "JobNoID", "WorkOrderID",
                                      "LocationID", "Location", "Warehouse", "LotID", "LotNo", "LotReq", "SerialID", "SerReq", "isReserved", "OrderSourceID"}}}
        ' PickListPage.loadLines adds these three after each load.
        Dim added As New Dictionary(Of String, String()) From {{"sh_new_detail", {"Picked", "Ship", "BarKey"}}}
        ' Only procedures named in reads are checked. A name is removed once checked, so a second
        ' definition under the same name is passed over.
        For Each proc In SqlScriptTests.Statements("database_scripts", "procedures").OfType(Of CreateProcedureStatement)()
            Dim name As String = proc.ProcedureReference.Name.BaseIdentifier.Value
            If Not reads.ContainsKey(name) Then Continue For
            Dim selected As New SelectedNames
            ' The visitor takes output names from every select list in the body, subqueries
            ' included, so a column counts as returned wherever any select list names it.
            proc.Accept(selected)
            For Each column In reads(name)
                Assert.True(selected.Names.Contains(column), name & " returns no " & column)
            Next
            ' A procedure that has no screen-added columns gets an empty array, so this loop does
            ' nothing for it.
            For Each column In If(added.ContainsKey(name), added(name), {})
                Assert.False(selected.Names.Contains(column), name & " returns " & column & ", which the screen adds")
            Next
            reads.Remove(name)
        Next
        ' Any name still here had no CREATE PROCEDURE in the script.
        Assert.Empty(reads.Keys)
    End Sub

    ' The names of the columns the procedure's SELECT lists return.
    Private Class SelectedNames
        Inherits TSqlFragmentVisitor
        ''' <summary>
        ''' Case-insensitive, as SQL Server names usually are, so AccountNo and accountno count as
        ''' one column.
        ''' </summary>
        Public Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Overrides Sub Visit(node As SelectScalarExpression)
            Dim column = TryCast(node.Expression, ColumnReferenceExpression)
            ' An alias wins. Otherwise a column reference gives its last part, so t.AccountNo
            ' gives AccountNo; any other unaliased expression adds nothing.
            If node.ColumnName IsNot Nothing Then
                Names.Add(node.ColumnName.Value)
            ElseIf column IsNot Nothing Then
                Names.Add(column.MultiPartIdentifier.Identifiers.Last().Value)
            End If
        End Sub
    End Class
End Class
