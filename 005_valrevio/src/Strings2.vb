' Shared text helpers for report output: they render a DataTable as tab-separated text, build
' date-range captions, a settings-driven footer and signed balance strings, and tidy file names by
' stripping whitespace and truncating. TableToString calls setMiddleSpace to space out column
' headers. subString and StandardFileName both run StripWhiteSpace before cutting to length.
' Option Compare Text makes the = and <> string tests here case-insensitive, including the
' empty-setting checks.
Option Compare Text
Public Class Strings2

    ''' <summary>
    ''' Headers and cells are written only when the table has rows; otherwise the result is a line
    ''' break followed by "No data found". Columns whose ColumnMapping is Hidden are skipped in both
    ''' headers and cells. The separator is reset for each row so no line starts with a tab. The
    ''' line break after the header block is added even when includeHeaders is False, so the text
    ''' then opens with an empty line.
    ''' </summary>
    Public Shared Function TableToString(ByVal dt As DataTable, Optional ByVal includeHeaders As Boolean = True) As String
        Dim s As String = String.Empty
        Dim seperator As String = String.Empty

        If dt.Rows.Count > 0 Then
            If includeHeaders = True Then
                For Each column As DataColumn In dt.Columns
                    If column.ColumnMapping <> MappingType.Hidden Then
                        s += seperator + setMiddleSpace(column.ColumnName)
                        seperator = vbTab
                    End If
                Next
            End If
            s += ControlChars.NewLine
            For Each row As DataRow In dt.Rows
                seperator = String.Empty
                For Each column As DataColumn In dt.Columns
                    If column.ColumnMapping <> MappingType.Hidden Then
                        ' DBNull cells become empty text so the tab columns still line up.
                        If Not Convert.IsDBNull(row(column.ColumnName)) Then
                            s += seperator + row(column.ColumnName).ToString()
                        Else
                            s += seperator + ""
                        End If
                        seperator = vbTab
                    End If
                Next
                s += ControlChars.NewLine
            Next
        Else
            s += ControlChars.NewLine + "No data found"
        End If

        Return s
    End Function


    ''' <summary>
    ''' A range that starts and ends on the same calendar day shows one date. A longer range shows
    ''' both dates joined by " - ", each in the display format from settings.
    ''' </summary>
    Public Shared Function DateCaption(ByVal fromDate As DateTime, ByVal tilldate As DateTime) As String
        If fromDate.Year = tilldate.Year And fromDate.DayOfYear = tilldate.DayOfYear Then
            Return fromDate.ToString(settings.getDisplayDateformat())
        ElseIf fromDate.Year = tilldate.Year And fromDate.Month = tilldate.Month And fromDate.Day = 1 And tilldate.Day = Date.DaysInMonth(tilldate.Year, tilldate.Month) Then
            Return fromDate.ToString(settings.getDisplayDateformat()) + " - " + tilldate.ToString(settings.getDisplayDateformat())
        Else
            Return fromDate.ToString(settings.getDisplayDateformat()) + " - " + tilldate.ToString(settings.getDisplayDateformat())
        End If
    End Function

    Public Shared Function DateCaptionShort(ByVal fromDate As DateTime, ByVal tilldate As DateTime) As String
        ' Uses the current culture's short date pattern rather than the settings display format,
        ' with two spaces on each side of "to".
        Return fromDate.ToShortDateString + "  to  " + tilldate.ToShortDateString
    End Function

    ''' <summary>
    ''' Each non-empty setting becomes its own line, in the order website, registration number, VAT
    ''' number, and each keeps its trailing line break. With all three empty the result is an empty
    ''' string.
    ''' </summary>
    Public Shared Function Footer() As String
        Dim stl As System.Text.StringBuilder = New System.Text.StringBuilder
        If My.Settings.Website <> "" Then
            stl.AppendLine(My.Settings.Website)
        End If
        If My.Settings.RegNo <> "" Then
            stl.AppendLine(My.Settings.RegNo)
        End If

        If My.Settings.VatNo <> "" Then
            stl.AppendLine(My.Settings.VatNo)
        End If
        Return stl.ToString
    End Function

    ''' <summary>
    ''' BalBrackets selects the sign style, and any value other than 0, 1 or 2 falls through to
    ''' "n.a.". An empty format defaults to "N2". With symbol "$" and -150.5, style 0 gives "$150.50
    ''' D", style 1 "($150.50)" and style 2 "-$150.50". A positive 150.5 gives "$150.50 C" in style
    ''' 0 and "$150.50" otherwise, and zero gives "$0.00" with no suffix.
    ''' </summary>
    Public Shared Function BalanceSuffix(ByVal CurrencySymbol As String, ByVal BalanceValue As Decimal, ByVal strRoundDec As String) As String
        If strRoundDec = "" Then
            strRoundDec = "N2"
        End If
        If My.Settings.BalBrackets = 0 Then
            Dim strSuffix As String = ""
            If BalanceValue > 0 Then
                strSuffix = " " + "C"
            ElseIf BalanceValue < 0 Then
                strSuffix = " " + "D"
            ElseIf BalanceValue = 0 Then
                strSuffix = ""
            End If
            Return CurrencySymbol + Math.Abs(BalanceValue).ToString(strRoundDec) + strSuffix
        ElseIf My.Settings.BalBrackets = 1 Then
            If BalanceValue > 0 Then
                Return CurrencySymbol + BalanceValue.ToString(strRoundDec)
            ElseIf BalanceValue < 0 Then
                Return "(" + CurrencySymbol + Convert.ToDecimal(Math.Abs(BalanceValue)).ToString(strRoundDec) + ")"
            ElseIf BalanceValue = 0 Then
                Return CurrencySymbol + Math.Abs(0).ToString(strRoundDec)
            End If
        ElseIf My.Settings.BalBrackets = 2 Then
            If BalanceValue > 0 Then
                Return CurrencySymbol + BalanceValue.ToString(strRoundDec)
            ElseIf BalanceValue < 0 Then
                Return "-" + CurrencySymbol + Convert.ToDecimal(Math.Abs(BalanceValue)).ToString(strRoundDec)
            ElseIf BalanceValue = 0 Then
                Return CurrencySymbol + Math.Abs(0).ToString(strRoundDec)
            End If
        End If
        Return "n.a."
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash. Forward slashes are only used when there is no
    ''' backslash, so "a\b/c.pdf" yields "b/c.pdf" while "folder/sub/report.pdf" yields
    ''' "report.pdf". A string with neither separator comes back unchanged.
    ''' </summary>
    Public Shared Function getURIFleName(ByVal uri As String) As String
        If uri.Contains("\") Then
            uri = uri.ToString.Substring(uri.ToString.LastIndexOfAny(New [Char]() {"\"}) + 1)
        ElseIf uri.Contains("/") Then
            uri = uri.ToString.Substring(uri.ToString.LastIndexOfAny(New [Char]() {"/"}) + 1)
        End If
        Return uri
    End Function

    ''' <summary>
    ''' Inserts one space before the first upper-case letter at index 2 or later, turning
    ''' "ItemNumber" into "Item Number" and "ABCD" into "AB CD". Later capitals are left alone, and
    ''' names shorter than three characters are returned as they are.
    ''' </summary>
    Public Shared Function setMiddleSpace(ByVal inputName As String) As String

        If inputName.Length < 3 Then
            Return inputName
        End If
        Dim itemCount As Integer
        For itemCount = 2 To inputName.Length - 1
            If Char.IsUpper(inputName.Substring(itemCount, 1)) Then
                inputName = inputName.Insert(itemCount, " ")
                Exit For
            End If
        Next
        Return inputName
    End Function

    Public Shared Function subString(ByVal maxlength As Integer, ByVal str As String) As String
        'replace extra whitespaces etc
        str = StripWhiteSpace(str)
        ' Whitespace is removed everywhere, not just trimmed, before cutting to maxlength, so
        ' "Sales  Report" with maxlength 8 becomes "SalesRep".
        If str.Length > maxlength Then
            str = str.Substring(0, maxlength)
        End If
        Return str
    End Function

    Public Shared Function StandardFileName(ByVal str As String) As String
        'replace extra whitespaces etc
        str = StripWhiteSpace(str)
        ' Same as subString with a fixed limit of 25 characters.
        If str.Length > 25 Then
            str = str.Substring(0, 25)
        End If
        Return str
    End Function

    Public Shared Function StripWhiteSpace(ByVal source As String) As String
        Dim m As System.Text.RegularExpressions.Match
        Dim r As System.Text.RegularExpressions.Regex
        Dim sr As String = ""
        ' \S* matches each run of non-whitespace characters plus empty matches between them.
        ' Joining every match therefore drops all spaces, tabs and line breaks, so "a b c" becomes
        ' "abc".
        r = New System.Text.RegularExpressions.Regex("\S*")

        For Each m In r.Matches(source)
            sr += m.ToString
        Next
        Return sr

    End Function

    Public Shared Function ConversionDisplayDecimals(ByVal ConversionRate As Decimal) As String
        ' A rate of exactly 1 or below gets four decimals, so 0.0725 shows as 0.0725 rather than
        ' 0.07, while 18.5 uses two.
        If ConversionRate > 1 Then Return "N2" Else Return "N4"
    End Function

End Class
