' Turns tabular data into comma-separated text for the clipboard. Copy writes a header line of
' column names and then one line per row, leaving out columns whose ColumnMapping is Hidden.
' importTemplate writes a fixed title, today's long date and one line listing the items of an
' ArrayList. Both methods return the text and do not place it on the clipboard themselves.
Imports System.Text
<Serializable()> Public Class CopyToClipBoard
    Public Function Copy(ByVal dt As System.Data.DataTable) As System.String
        Dim clipboardData As New StringBuilder
        Try
            Dim Row As Integer
            Dim Column As Integer
            Dim RowValue As String
            ' add headers
            Dim Separator As String = ""
            ' The header and every data line check ColumnMapping in the same way, so the same
            ' columns appear in both, in table order.
            For Each Col As DataColumn In dt.Columns
                If Col.ColumnMapping <> MappingType.Hidden Then
                    clipboardData.Append(Separator).Append(Col.ColumnName)
                    Separator = ", "
                End If
            Next Col
            clipboardData.Append(ControlChars.CrLf)
            Column = -1
            ' Each row starts with an empty separator, so values on a line are joined by ", " with
            ' no separator in front of the first one, and each line ends in CrLf.
            For Row = 0 To dt.Rows.Count - 1
                Separator = ""
                For Column = 0 To dt.Columns.Count - 1
                    If (dt.Columns(Column).ColumnMapping <> MappingType.Hidden) Then
                        ' A DBNull cell becomes an empty string and then a single dash. For
                        ' example, a row holding a, null and c is written as "a, -, c".
                        If IsDBNull(dt.Rows(Row).Item(Column)) Then
                            RowValue = ""
                        Else
                            ' The cell object is converted to String implicitly. A value that
                            ' cannot be converted raises an exception, which the Catch below
                            ' handles.
                            RowValue = dt.Rows(Row).Item(Column)
                        End If
                        If RowValue = "" Then
                            RowValue = "-"
                        End If
                        ' A value holding a comma is quoted, with inner quotes doubled, so it stays one field.
                        If RowValue.Contains(",") Then
                            RowValue = """" & RowValue.Replace("""", """""") & """"
                        End If
                        clipboardData.Append(Separator & RowValue)
                        Separator = ", "
                    End If

                Next Column
                clipboardData.Append(ControlChars.CrLf)
            Next Row
        Catch ex As Exception
            ' If anything fails, a message box is shown and the text built up to that point is
            ' still returned, so a caller can receive a partial table with no other sign of the
            ' error.
            Dim strError As String = "Copy to clipboard , Error  - unable to copy file"
            MsgBox("Copy to clipboard , Error  - unable to copy file", _
            MsgBoxStyle.OkOnly, "Copy to ClipBoard")

        End Try
        Return clipboardData.ToString()
    End Function

    ''' <summary>
    ''' Builds the template as a "Data Sheet Name" line, a blank line, a line holding the current
    ''' long date, and then one line of the list's items converted with ToString.
    ''' </summary>
    Public Function importTemplate(ByVal it As ArrayList) As System.String
        Dim clipboardData As New StringBuilder
        Try
            Dim Column As Integer
            Dim RowValue As String
            clipboardData.Append("Data Sheet Name")
            clipboardData.Append(ControlChars.CrLf)
            clipboardData.Append(ControlChars.CrLf)
            'Append the label that apears before the user's current date on the datasheet
            clipboardData.Append("Date:  " & Now.ToLongDateString)
            clipboardData.Append(ControlChars.CrLf)
            RowValue = ""
            ' The separator is written before every item except the first. An empty list still
            ' produces the title and date lines plus a final line break.
            For Column = 0 To it.Count - 1
                clipboardData.Append(RowValue & it(Column).ToString)
                RowValue = ", "
            Next Column
            clipboardData.Append(ControlChars.CrLf)

        Catch ex As Exception
            Dim strError As String = "Copy to clipboard , Error  - unable to copy template"
            MsgBox("Copy to clipboard , Error  - unable to copy template", _
            MsgBoxStyle.OkOnly, "Copy to ClipBoard")

        End Try
        Return clipboardData.ToString()
    End Function

End Class
