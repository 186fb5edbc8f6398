''' <summary>
''' Combines the calendar day of finddate with a time typed as three or four digits into one
''' DateTime whose seconds are zero. Empty input or input of any other length shows a message box
''' and then throws ArgumentException.
''' </summary>
Public Class cmbDate
    Public Shared Function InPutValues(finddate As Date, hhmm As String) As Date

        If hhmm = "" Then
            MsgBox("Error - time must be specified.", MsgBoxStyle.Critical)
            Throw New ArgumentException("Error - time must be specified.", NameOf(hhmm))
        End If
        Dim hh, mm As Integer
        Select Case hhmm.Length
            Case 4
                hh = Convert.ToInt32(hhmm.Substring(0, 2))
                mm = Convert.ToInt32(hhmm.Substring(2, 2))
            ' With three digits only the first one is the hour, so "930" and "0930" both give
            ' 9:30.
            Case 3
                hh = Convert.ToInt32(hhmm.Substring(0, 1))
                mm = Convert.ToInt32(hhmm.Substring(1, 2))
            Case Else
                MsgBox("Error - time must have three or four digits.", MsgBoxStyle.Critical)
                Throw New ArgumentException("Error - time must have three or four digits.", NameOf(hhmm))
        End Select

        Dim yy, mo, dd As Integer
        yy = finddate.Year
        mo = finddate.Month
        dd = finddate.Day

        ' An hour above 23 or a minute above 59 makes this constructor throw. Text that is not
        ' digits has already failed in Convert.ToInt32.
        Dim mydate As Date = New DateTime(yy, mo, dd, hh, mm, 0)

        Return mydate

    End Function

End Class
