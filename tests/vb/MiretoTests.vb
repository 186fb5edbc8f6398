Imports System.Data
Imports Xunit
Imports mireto

Public Class MiretoTests

    <Fact>
    Public Sub VerifyDecimalTakesNonNegativeNumbers()
        Dim result As Decimal
        ' valid hands the parsed number back through result, which the test reads after the call.
        Assert.True(verifyDecimal.valid("12.5", result))
        Assert.Equal(12.5D, result)
        ' A negative number fails valid but passes validNegative, which writes -3 into result.
        Assert.False(verifyDecimal.valid("-3", result))
        Assert.True(verifyDecimal.validNegative("-3", result))
        Assert.Equal(-3D, result)
    End Sub

    <Fact>
    Public Sub VerifyDecimalPercentageKeepsZeroToHundred()
        Assert.True(verifyDecimalPercentage.valid("99.5"))
        Assert.False(verifyDecimalPercentage.valid("100.1"))
    End Sub

    <Fact>
    Public Sub VerifyTimeReadsThreeAndFourDigits()
        ' A three-digit value such as 930 is accepted, and so is 2359; 2460 is rejected.
        Assert.True(verifyTime.is24HrFormat("930"))
        Assert.True(verifyTime.is24HrFormat("2359"))
        Assert.False(verifyTime.is24HrFormat("2460"))
    End Sub

    <Fact>
    Public Sub VerifyWhiteSpaceFindsBlanks()
        Assert.True(verifyWhiteSpace.hasNoWhiteSpace("AB12"))
        Assert.False(verifyWhiteSpace.hasNoWhiteSpace("AB 12"))
    End Sub

    <Fact>
    Public Sub WholeNumbersWithAndWithoutZero()
        Dim n As Integer
        Assert.True(isWholeNumber.valid("42"))
        ' isWholeNumber rejects zero and, through TryParse, a negative; isWholeNumberPlusZero
        ' admits zero but still rejects text with a letter in it.
        Assert.False(isWholeNumber.valid("0"))
        Assert.False(isWholeNumber.TryParse("-2", n))
        Assert.True(isWholeNumberPlusZero.valid("0"))
        Assert.False(isWholeNumberPlusZero.valid("4a"))
        Assert.True(isWholeNumberPlusZero.TryParse("0", n))
    End Sub

    <Fact>
    Public Sub ConversionRateNeedsDecimalPoint()
        Assert.True(ConversionRate.valid("1.2500"))
        Assert.False(ConversionRate.valid("1"))
    End Sub

    <Fact>
    Public Sub StripNonDigitsKeepsDigits()
        Assert.Equal("0123", StripNonDigits.stripped("(01) 2-3x"))
    End Sub

    <Fact>
    Public Sub TimeCorrectorPadsHoursAndMinutes()
        ' Hour and minute are each padded to two digits, and an empty minute becomes 00: (9, 5)
        ' gives 0905, (14, "") gives 1400.
        Assert.Equal("0905", timeCorrector.hhmmComponent("9", "5"))
        Assert.Equal("1400", timeCorrector.hhmmComponent("14", ""))
    End Sub

    <Fact>
    Public Sub CmbDateJoinsDateAndTime()
        ' The date comes from the first argument and the time from the text: 17:00 on 5 March
        ' becomes 09:30 on the same day.
        Assert.Equal(New Date(2024, 3, 5, 9, 30, 0), cmbDate.InPutValues(New Date(2024, 3, 5, 17, 0, 0), "930"))
    End Sub

    ''' <summary>
    ''' A shared fixture: a hidden integer ID, then Code and Name. The rows are out of code order,
    ''' and the second row has a DBNull Name for the empty-value tests.
    ''' </summary>
    Private Shared Function Table() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("ID", GetType(Integer)).ColumnMapping = MappingType.Hidden
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Name", GetType(String))
        dt.Rows.Add(1, "B20", "Bolt")
        dt.Rows.Add(2, "A10", DBNull.Value)
        dt.Rows.Add(3, "C30", "Clip")
        Return dt
    End Function

    <Fact>
    Public Sub TableSortSortsByVisibleColumn()
        ' Column 0 has to be Code, the first visible column: sorting the hidden ID in descending
        ' order would leave B20 last, not A10. False gives descending order, C30, B20, A10, and
        ' the last argument becomes the TableName.
        Dim sorted As DataTable = tableSort.sorted(Table(), 0, False, "items")
        Assert.Equal("C30", sorted.Rows(0)("Code"))
        Assert.Equal("A10", sorted.Rows(2)("Code"))
        Assert.Equal("items", sorted.TableName)
        Dim same As DataTable = Table()
        ' An index of -1 hands back the very table passed in, not a sorted copy.
        Assert.Same(same, tableSort.sorted(same, -1))
    End Sub

    <Fact>
    Public Sub IndexSearchMatchesStartIgnoringCase()
        Dim dt As DataTable = Table()
        ' The search text matches the start of a Code value, ignoring case: c3 finds C30 in row 2
        ' and a1 finds A10 in row 1.
        Assert.Equal(2, IndexSearch.indexSearch("c3", dt, 0, 1))
        Assert.Equal(1, IndexSearch.indexSearch("a1", dt, 0, 1))
    End Sub

    <Fact>
    Public Sub GlPeriodsListsNinePeriods()
        Dim dt As DataTable = New glPeriods().getGLPeriods(Today)
        ' Nine periods are expected. Row 8 starts on 1 January of last year, and row 6 spans a
        ' whole month, ending the day before the next month begins.
        Assert.Equal(9, dt.Rows.Count)
        Dim prevYear As DataRow = dt.Rows(8)
        Assert.Equal(New Date(Now.Year - 1, 1, 1), prevYear("PeriodStart"))
        Dim prevMonth As DataRow = dt.Rows(6)
        Dim start As Date = CDate(prevMonth("PeriodStart"))
        Assert.Equal(start.AddMonths(1).AddDays(-1).Date, CDate(prevMonth("PeriodEnd")).Date)
    End Sub

    <Fact>
    Public Sub GlPeriodsTakesLeapDayYearEnd()
        Assert.Equal(9, New glPeriods().getGLPeriods(New Date(2024, 2, 29)).Rows.Count)
    End Sub

    <Fact>
    Public Sub GlMonthsListsThisYearThenPreviousYear()
        Dim dt As DataTable = glPeriods.getGLMonths()
        ' Row 0 is marked to date, rows 1 to Month-1 current yr, then twelve rows of last year, so
        ' in March 15 rows; the last is January of last year, ending at 23:59:59.999.
        Assert.Equal(Now.Month + 12, dt.Rows.Count)
        Assert.Equal("to date", dt.Rows(0)("DisplayCol3"))
        For i As Integer = 1 To Now.Month - 1
            Assert.Equal("current yr", dt.Rows(i)("DisplayCol3"))
        Next
        Dim january As DataRow = dt.Rows(dt.Rows.Count - 1)
        Assert.Equal("previous yr", january("DisplayCol3"))
        Assert.Equal(New Date(Now.Year - 1, 1, 1), january("PeriodStart"))
        Assert.Equal(New Date(Now.Year - 1, 1, 31, 23, 59, 59, 999), january("PeriodEnd"))
    End Sub

    <Fact>
    Public Sub CopyToClipBoardSkipsHiddenColumnsAndMarksEmpty()
        ' Lines are split on CRLF with empty ones dropped. Fields join with a comma and a space,
        ' the hidden ID is left out and a DBNull shows as a dash.
        Dim lines As String() = New CopyToClipBoard().Copy(Table()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Code, Name", lines(0))
        Assert.Equal("A10, -", lines(2))
    End Sub

    <Fact>
    Public Sub CopyToClipBoardKeepsValueWithCommaInOneField()
        Dim dt As DataTable = Table()
        dt.Rows.Add(4, "D40", "Nut, ""M6""")
        Dim lines As String() = New CopyToClipBoard().Copy(dt).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("D40, ""Nut, """"M6""""""", lines(4))
    End Sub

    <Fact>
    Public Sub EMailNeedsNameAtAndDottedDomain()
        ' An address needs a name, an @ and a dotted domain with no spaces; empty text and DBNull
        ' both give False rather than throwing.
        Assert.True(EMail.valid("sales@example.com"))
        Assert.False(EMail.valid("sales@example"))
        Assert.False(EMail.valid("sales @example.com"))
        Assert.False(EMail.valid(""))
        Assert.False(EMail.valid(DBNull.Value))
    End Sub
End Class
