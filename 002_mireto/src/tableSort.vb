Imports System
Imports System.Data

' class that sorts the values based on column index value
Public Class tableSort

    ''' <summary>
    ''' SortCol counts only columns whose ColumnMapping is not Hidden, so hidden columns are
    ''' skipped when the position is counted. The original table is returned unchanged when it
    ''' has no rows or SortCol is negative.
    ''' </summary>
    Public Shared Function sorted(ByVal dtIndexTable As DataTable, ByVal SortCol As Integer, Optional asc As Boolean = True, Optional tableName As String = Nothing) As DataTable
        If dtIndexTable.Rows.Count = 0 Then Return dtIndexTable
        If SortCol < 0 Then Return dtIndexTable

        Dim i As Integer
        Dim SortColName As String = ""
        For Each columnI As DataColumn In dtIndexTable.Columns
            If Not columnI.ColumnMapping = MappingType.Hidden Then
                If i = SortCol Then
                    SortColName = columnI.ColumnName
                    Exit For
                Else
                    i += 1
                End If
            End If
        Next
        ' No visible column sits at that position, so the caller gets back the same instance,
        ' not a sorted copy.
        If SortColName = "" Then Return dtIndexTable

        Dim sortString As String
        If asc Then 'ascending sort
            sortString = SortColName
        Else 'descending sort
            sortString = SortColName + " DESC"
        End If

        ' a temporary table ("sorted table") will be built from the original to hold sorted values
        Dim dtTempTable As DataTable = dtIndexTable.Clone() ' copies the schema only from the original

        ' an array of datarows (items, that hold actual data; which is not the same as schema) for the target table are fetched from original table
        ' arguments: filter-criteria string is empty=all, sort-string
        Dim dataRowsI As DataRow() = dtIndexTable.Select("", sortString)
        ' each datarow is inserted to the temp table as last item in temp table
        For Each rowI As DataRow In dataRowsI
            dtTempTable.ImportRow(rowI)
        Next
        If tableName IsNot Nothing Then
            dtTempTable.TableName = tableName
        End If
        ' ImportRow keeps each row's state, so accepting here marks every row in the returned
        ' table as Unchanged.
        dtTempTable.AcceptChanges()
        Return dtTempTable
    End Function

    ''' <summary>
    ''' Unlike sorted, an empty input yields an empty clone rather than the original instance.
    ''' The column is picked by name, so hidden columns can be used.
    ''' </summary>
    Public Shared Function SortTableColName(ByVal dtIndexTable As DataTable, ByVal SortColName As String, Optional asc As Boolean = True, Optional filter As Boolean = True) As DataTable
        ' sorts by the named column; when filter is set, only the first row of each value is kept
        Dim sortString As String
        If asc Then 'ascending sort
            sortString = SortColName
        Else 'descending sort
            sortString = SortColName + " DESC"
        End If
        Dim dtTempTable As DataTable = dtIndexTable.Clone()
        Dim dataRowsI As DataRow() = dtIndexTable.Select("", sortString)
        Dim sortedCol As String = ""
        For Each rowI As DataRow In dataRowsI
            If filter = True Then
                ' This relies on the rows already being sorted. Equal values sit next to each
                ' other, so only the first row of each run is imported.
                If rowI.Item(SortColName) <> sortedCol Then
                    dtTempTable.ImportRow(rowI)
                    sortedCol = rowI.Item(SortColName)
                End If
            Else
                dtTempTable.ImportRow(rowI)
            End If
        Next
        dtTempTable.AcceptChanges()
        Return dtTempTable
    End Function
End Class
