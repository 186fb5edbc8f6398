Imports System.Text.RegularExpressions

Public Class verifyTime

    ''' <summary>
    ''' Reads 3 digits as h+mm and 4 as hh+mm. "930" is 9:30 and "2359" passes, while "2400",
    ''' "0960" and "9:30" fail.
    ''' </summary>
    Public Shared Function is24HrFormat(ByVal source As String) As Boolean

        Dim _hr As Integer
        Dim _min As Integer

        ' regex to check if the time entered is a 3-4 digit number
        ' only this form of 24hr format time is checked for validity
        Dim timeRegex As New Regex("^\d{3,4}$")
        ' source must not be Nothing, because Regex.IsMatch throws on a null input.
        If timeRegex.IsMatch(source) = False Then Return False 'contains characters that cant be in a time

        ' convert the string to int.
        ' can do this cuz we know it is already tested valid: needs 3-4 digits only.
        If source.Length = 4 Then
            _hr = CInt(source.Substring(0, 2))
            _min = CInt(source.Substring(2, 2))
        ElseIf source.Length = 3 Then
            _hr = CInt(source.Substring(0, 1))
            _min = CInt(source.Substring(1, 2))
        End If

        ' hour must be between 0 and 23
        If _hr < 0 Or _hr > 23 Then Return False

        ' minute must be between 0 and 59
        If _min < 0 Or _min > 59 Then Return False

        Return True

    End Function
End Class
