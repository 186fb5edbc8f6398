' Dialog that turns pasted comma-separated text into rows of a public DataTable with item number,
' description, quantity and unit price columns. The schema is set when the page loads. OK parses
' the text box and closes with DialogResult True only when every line parses, which leaves the
' rows in dtPaste for the caller.
Option Compare Text
Imports mireto
Imports System.ServiceModel
Imports System.Math
Imports System.Windows


Partial Public Class soe_import_records_paste
    Public dtPaste As New DataTable

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        setSchema()
    End Sub
    Private Sub setSchema()
        dtPaste.Columns.Clear()
        dtPaste.Columns.Add("ItemNumber", GetType(String))
        dtPaste.Columns.Add("Description", GetType(String))
        dtPaste.Columns.Add("Quantity", GetType(Integer))
        dtPaste.Columns.Add("UnitPrice", GetType(Decimal))
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        txtImportColumns.Text = ""
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    Private Function readTextBox() As Boolean

        Dim i As Integer
        Try
            dtPaste.Clear()
            Dim strArray() As String
            Dim myString As String = txtImportColumns.Text

            ' Splitting on both CR and LF and dropping empty entries handles CRLF line endings and
            ' blank lines. As a result, the line numbers in the error message count only non-empty
            ' lines.
            Dim lines() As String = myString.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To lines.Count - 1
                Dim line As String = lines(i)
                strArray = line.Split(",")
                ' Under Option Compare Text this comparison ignores case, so a header line whose
                ' first field is ItemNumber in any casing is skipped.
                If strArray(0).ToString <> "ItemNumber" Then

                    Dim newRow = dtPaste.NewRow
                    newRow("ItemNumber") = strArray(0)
                    newRow("Description") = strArray(1)
                    ' Text is assigned to the typed columns and converted there. A non-numeric
                    ' quantity or price, or a line with fewer than four fields, throws and ends
                    ' parsing, while any fields after the fourth are ignored.
                    newRow("Quantity") = strArray(2)
                    newRow("UnitPrice") = strArray(3)
                    dtPaste.Rows.Add(newRow)
                    dtPaste.AcceptChanges()
                End If
            Next
            dtPaste.AcceptChanges()

        Catch
            ' i still holds the index of the failing line, so a bad second line reports "Line No
            ' :2". Rows added before that line stay in dtPaste until the next attempt clears the
            ' table.
            MessageBox.Show("Line No :" + (i + 1).ToString + " not in format")
            Return False
        End Try

        Return True
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If readTextBox() = False Then Exit Sub
        Me.DialogResult = True
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub


End Class
