''' <summary>
''' Joins hour and minute strings into one hhmm string, padding each part according to its length;
''' length pairs not listed are joined unchanged.
''' </summary>
Public Class timeCorrector
    Public Shared Function hhmmComponent(ByVal hhInt As String, ByVal mmInt As String) As String
        Dim hh As String = hhInt
        Dim mm As String = mmInt
        Dim hhmm As String
        ' Example: hh "7" and mm "5" give "0705", and an empty minute becomes "00".
        If hh.Length = 1 And mm.Length = 1 Then
            hhmm = "0" + hh + "0" + mm
        ElseIf hh.Length = 1 And mm.Length = 0 Then
            hhmm = "0" + hh + "00"
        ElseIf hh.Length = 1 And mm.Length = 2 Then
            hhmm = "0" + hh + mm
        ElseIf hh.Length = 2 And mm.Length = 0 Then
            hhmm = hh + "00"
        ElseIf hh.Length = 2 And mm.Length = 1 Then
            hhmm = hh + "0" + mm
        ElseIf hh.Length = 0 And mm.Length = 1 Then
            hhmm = "000" + mm
        Else
            hhmm = hh + mm
        End If
        ' An all-zero result, such as from hh "0" and mm "0", is returned as "1000".
        If hhmm = "0000" Then hhmm = "1000"

        Return hhmm
    End Function
End Class
