''' <summary>
''' Builds tables of named reporting periods, where each row has three display texts and a
''' PeriodStart/PeriodEnd pair. getGLPeriods adds a "This Day" row and then calls helpers that each
''' append one row, in a fixed order. The shared getGLMonths lists each month of the current year
''' back from the present, followed by every month of the previous year. Both methods build the same
''' five columns, read the system clock, and return whatever rows were added if an exception stops
''' them part way.
''' </summary>
Public Class glPeriods
    Public Function getGLPeriods(glDate As Date) As DataTable
        Dim dtTime As Date = glDate.Date.AddYears(Now.Year - glDate.Year)
        If dtTime > Now Then
            dtTime = dtTime.AddYears(-1)
        End If

        Dim dt As New DataTable()
        Try
            dt.Columns.Add("DisplayDate", GetType(String))
            dt.Columns.Add("DisplayCol2", GetType(String))
            dt.Columns.Add("DisplayCol3", GetType(String))
            dt.Columns.Add("PeriodStart", GetType(Date))
            dt.Columns.Add("PeriodEnd", GetType(Date))

            Dim dr As DataRow = dt.NewRow

            dr("DisplayDate") = "This Day "
            dr("DisplayCol2") = ""
            dr("DisplayCol3") = "to date"
            ' "This Day" starts one second after midnight rather than at midnight, and it ends at
            ' the moment of the call.
            dr("PeriodStart") = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 1)
            dr("PeriodEnd") = Now
            dt.Rows.Add(dr)

            ' The call order fixes the row order: 0 day, 1 this week, 2 this month, 3 this
            ' quarter, 4 this year, 5 previous week, 6 previous month, 7 previous quarter, 8
            ' previous year. A caller that picks rows by index depends on this order.
            getThisWeek(dt)
            getThisMonth(dt)
            getThisQuarter(dt)
            getThisYear(dt)
            getPreviousWeek(dt)
            getPreviousMonth(dt)
            getPreviousQuarter(dt)
            getPreviousYear(dt)
        Catch ex As Exception

        End Try
        Return dt

    End Function

    'gl weeks are sunday thru saturday
    'this week runs monday thru sunday
    Private Sub getThisWeek(dt As DataTable)
        ' deviation is how many days to step back from today to reach Monday. For example, it is
        ' -3 on a Thursday and -6 on a Sunday.
        Dim deviation As Integer = 0 'indicates how many days off the current date is from monday
        Select Case Today.DayOfWeek
            Case DayOfWeek.Monday : deviation = 0
            Case DayOfWeek.Tuesday : deviation = -1
            Case DayOfWeek.Wednesday : deviation = -2
            Case DayOfWeek.Thursday : deviation = -3
            Case DayOfWeek.Friday : deviation = -4
            Case DayOfWeek.Saturday : deviation = -5
            Case DayOfWeek.Sunday : deviation = -6
        End Select

        ' The week starts at midnight of that Monday and ends at the moment of the call. On a
        ' Monday it therefore starts at today's midnight.
        Dim dtTime As Date = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)

        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "This Week "
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = "to date"
        dr("PeriodStart") = dtTime.AddDays(deviation)
        dr("PeriodEnd") = Now
        dt.Rows.Add(dr)
    End Sub
    'Previous Week is Monday thru Sunday instead of Sunday thru Saturday
    Private Sub getPreviousWeek(dt As DataTable)
        Dim dtEnd As Date 'used to calculate the end date
        Dim deviation As Integer = 0 'indicates how many days off the current date is from monday
        Select Case Today.DayOfWeek
            Case DayOfWeek.Monday : deviation = 0
            Case DayOfWeek.Tuesday : deviation = -1
            Case DayOfWeek.Wednesday : deviation = -2
            Case DayOfWeek.Thursday : deviation = -3
            Case DayOfWeek.Friday : deviation = -4
            Case DayOfWeek.Saturday : deviation = -5
            Case DayOfWeek.Sunday : deviation = -6
        End Select
        Dim dtTime As Date = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        dtEnd = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "Previous Week"
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = ""
        ' Both ends are shifted from today. On a Thursday the 15th, deviation is -3, so the start
        ' is the 5th (15-10), a Monday at midnight, and the end is the 11th (15-4), a Sunday at
        ' 23:59:59 with no milliseconds.
        dr("PeriodStart") = dtTime.AddDays(-7 + deviation)
        dr("PeriodEnd") = dtEnd.AddDays(deviation - 1)
        dt.Rows.Add(dr)
    End Sub

    Private Sub getThisMonth(dt As DataTable)
        Dim dtTime As Date = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
        ' Unlike the other "to date" rows, which end at Now, this period ends at the last
        ' millisecond of today.
        Dim dtEnd As Date = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59, 999)
        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "This Month "
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = "to date"
        dr("PeriodStart") = dtTime
        dr("PeriodEnd") = dtEnd
        dt.Rows.Add(dr)
    End Sub

    Private Sub getPreviousMonth(dt As DataTable)
        Dim dtTime As Date = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
        ' Going back one month from the 1st always lands in the previous month, and in January it
        ' rolls back to December of the year before. DaysInMonth then supplies that month's last
        ' day, so February ends on the 28th or 29th.
        dtTime = dtTime.AddMonths(-1)
        Dim dtEnd As Date = New Date(dtTime.Year, dtTime.Month, Date.DaysInMonth(dtTime.Year, dtTime.Month), 23, 59, 59, 999)
        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "Previous Month"
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = ""
        dr("PeriodStart") = dtTime
        dr("PeriodEnd") = dtEnd
        dt.Rows.Add(dr)
    End Sub

    Private Sub getThisQuarter(dt As DataTable)
        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "This Quarter "
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = "to date"
        dr("PeriodStart") = GetQuarterStart(Now)
        dr("PeriodEnd") = Now
        dt.Rows.Add(dr)
    End Sub

    Private Sub getThisYear(dt As DataTable)
        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "This Year "
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = "to date"
        dr("PeriodStart") = New Date(Now.Year, 1, 1, 0, 0, 0)
        dr("PeriodEnd") = Now
        dt.Rows.Add(dr)
    End Sub

    Private Sub getPreviousQuarter(dt As DataTable)
        ' Two days before the current quarter's start always falls in the previous quarter, even
        ' across a year boundary: from 1 January it lands on 30 December of the prior year.
        Dim dtTime As Date = GetQuarterStart(Now).AddDays(-2) 'a date in the prior quarter
        dtTime = GetQuarterStart(dtTime)
        ' Two months after a quarter's first day is in the quarter's last month. For example, a
        ' start of 1 April gives June, so the period ends on 30 June at 23:59:59.999.
        Dim dtEnd As Date = dtTime.AddMonths(2)

        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "Previous Quarter "
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = ""
        dr("PeriodStart") = dtTime
        dr("PeriodEnd") = New Date(dtEnd.Year, dtEnd.Month, Date.DaysInMonth(dtEnd.Year, dtEnd.Month), 23, 59, 59, 999)
        dt.Rows.Add(dr)
    End Sub

    Private Sub getPreviousYear(dt As DataTable)
        Dim dr As DataRow = dt.NewRow
        dr("DisplayDate") = "Previous Year "
        dr("DisplayCol2") = ""
        dr("DisplayCol3") = ""
        ' Covers all of last year, from 1 January at midnight to 31 December at 23:59:59.999.
        dr("PeriodStart") = New Date(Now.Year - 1, 1, 1)
        dr("PeriodEnd") = New Date(Now.Year - 1, 12, 31, 23, 59, 59, 999)
        dt.Rows.Add(dr)
    End Sub
    ''' <summary>
    ''' Maps a date to midnight on the first day of its calendar quarter in the same year: months
    ''' 1-3 give 1 January, 4-6 give 1 April, 7-9 give 1 July, and all other months give 1 October.
    ''' </summary>
    Private Function GetQuarterStart(dateSupplied As DateTime) As Date
        Dim iMonth As Integer
        Select Case dateSupplied.Month
            Case 1 To 3 : iMonth = 1
            Case 4 To 6 : iMonth = 4
            Case 7 To 9 : iMonth = 7
            Case Else : iMonth = 10
        End Select
        Dim dtdate As Date = New Date(dateSupplied.Year, iMonth, 1)
        Return dtdate
    End Function
    ''' <summary>
    ''' Select list for dates
    ''' to date / To date previous
    ''' monthname year  for this year
    ''' monthname year previous year for the previous year
    ''' </summary>
    ''' <returns>datatable</returns>
    Public Shared Function getGLMonths() As DataTable
        Dim dtStartDate As Date = New Date(Now.Year, 1, 1)
        If dtStartDate > Now Then
            dtStartDate = dtStartDate.AddYears(-1)
        End If
        Dim dr, dr1 As DataRow

        Dim dt As New DataTable()

        Try
            dt.Columns.Add("DisplayDate", GetType(String))
            dt.Columns.Add("DisplayCol2", GetType(String))
            dt.Columns.Add("DisplayCol3", GetType(String))
            dt.Columns.Add("PeriodStart", GetType(Date))
            dt.Columns.Add("PeriodEnd", GetType(Date))
            ' dtTime keeps the current day and time of day while it steps back one month at a
            ' time. AddMonths clamps the day, so the 31st becomes the 28th or 29th in February,
            ' but each step still reaches the intended month and stays on or after the 1st.
            Dim dtTime As Date = Now

            ' The loop starts at the current moment and steps back through the months of the
            ' current year, down to January.
            While dtTime >= dtStartDate
                dr = dt.NewRow
                'check the month of dtTime
                If dtTime.Month = Now.Month Then 'we are with in the current month
                    ' Only the first row is marked "to date", yet its PeriodEnd is still the end
                    ' of the whole month, not today. Every earlier month of this year is marked
                    ' "current yr".
                    dr("DisplayDate") = dtTime.ToString("MMMM")
                    dr("DisplayCol2") = dtTime.ToString("yyyy")
                    dr("DisplayCol3") = "to date"
                Else
                    dr("DisplayDate") = dtTime.ToString("MMMM")
                    dr("DisplayCol2") = dtTime.ToString("yyyy")
                    dr("DisplayCol3") = "current yr"
                End If
                dr("PeriodStart") = New Date(dtTime.Year, dtTime.Month, 1)
                ' PeriodEnd is the last millisecond of the month's last day.
                dr("PeriodEnd") = New Date(dtTime.Year, dtTime.Month, Date.DaysInMonth(dtTime.Year, dtTime.Month), 23, 59, 59, 999)
                dt.Rows.Add(dr)
                dtTime = dtTime.AddMonths(-1)
            End While
            ' Moving the bound back one year lets the second loop run from December of last year
            ' down to its January, which always adds exactly twelve "previous yr" rows. For
            ' example, run on 15 March, the first loop adds March, February and January, and this
            ' loop starts from 15 December.
            dtStartDate = dtStartDate.AddYears(-1)
            While dtTime >= dtStartDate
                dr1 = dt.NewRow
                dr1("DisplayDate") = dtTime.ToString("MMMM")
                dr1("DisplayCol2") = dtTime.ToString("yyyy")
                dr1("DisplayCol3") = "previous yr"
                dr1("PeriodStart") = New Date(dtTime.Year, dtTime.Month, 1)
                dr1("PeriodEnd") = New Date(dtTime.Year, dtTime.Month, Date.DaysInMonth(dtTime.Year, dtTime.Month), 23, 59, 59, 999)
                dt.Rows.Add(dr1)
                dtTime = dtTime.AddMonths(-1)
            End While
            ' AcceptChanges marks every added row as Unchanged, so this table shows no pending
            ' inserts. getGLPeriods does not call it.
            dt.AcceptChanges()
        Catch ex As Exception

        End Try
        Return dt
    End Function

End Class
