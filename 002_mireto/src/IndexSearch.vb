''' <summary>
''' Finds the first row whose text in column MatchCol begins with FindString, ignoring case, and
''' returns that row's index. An empty search shows a message box and returns OldPos unchanged. When
''' no row matches, a message box is shown and -1 is returned.
''' </summary>
Public Class IndexSearch
    Public Shared Function indexSearch(ByVal FindString As String, ByVal dtIndexTable As DataTable, ByVal OldPos As Integer, ByVal MatchCol As Integer) As Integer
        Dim i As Integer
        Dim test As String
        Dim FindStringLen As Integer
        indexSearch = -1

        If FindString = "" Then
            MsgBox("Enter a Search Value.", _
            MsgBoxStyle.Exclamation, "Find")
            indexSearch = OldPos
            Return indexSearch
        End If
        FindStringLen = FindString.Length
        For i = 0 To dtIndexTable.Rows.Count - 1
            ' A DBNull cell is overwritten with 0 in the table itself before the comparison, so
            ' the search changes the data it reads.
            If IsDBNull(dtIndexTable.Rows(i).Item(MatchCol)) Then
                dtIndexTable.Rows(i).Item(MatchCol) = 0
            End If
            test = dtIndexTable.Rows(i).Item(MatchCol)
            ' Only cells at least as long as the search text can match. For example, "ab" matches
            ' "ABC" but does not match "a".
            If FindStringLen <= test.Length Then
                If String.Compare(FindString, test.Substring(0, FindStringLen), True) = 0 Then
                    Return i
                End If
            End If

        Next i
        indexSearch = -1
        MsgBox("Record not found ", _
        MsgBoxStyle.Exclamation, "Find")
        Return indexSearch

    End Function
End Class
