' Reports errors to the user and to a daily text log. The two install routines only show a message
' box built from the caller's caption plus the exception's message and inner-exception text, and
' the SQL variant adds the server-reported line number. WriteMsg appends an entry to a per-day
' file under the configured log folder, then optionally shows a box. Each routine catches its own
' failure, shows a critical box and returns False, and otherwise returns True, so a problem while
' reporting is displayed rather than rethrown.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient


Public Class ErrorLog


    ''' <summary>
    ''' Each exception part stays empty when ex is Nothing, so this can be called with only a
    ''' caption. No return type is declared, so the True or False result comes back as Object.
    ''' </summary>
    Public Shared Function WriteMsgInstall(Msg As String, ex As Exception)
        Dim nme As String = My.Application.Info.ProductName


        Try

            Dim wMsg As String = ""
            Dim wInner As String = ""

            If Not ex Is Nothing Then
                wMsg = ex.Message
            End If
            If Not ex Is Nothing AndAlso Not ex.InnerException Is Nothing Then
                wInner = ex.InnerException.ToString
            End If
            Dim Entry As String() = {Msg, ", ", wMsg, ", ", wInner}
            MsgBox(String.Concat(Entry), vbOKOnly, nme)



        Catch unError As Exception

            Dim uinner As String = ""
            If Not unError.InnerException Is Nothing Then
                uinner = unError.InnerException.ToString
            End If
            Dim uEntry As String() = {nme, " Error - unable to write error message ", unError.Message, "  ", uinner}
            MsgBox(String.Concat(uEntry), vbCritical, nme)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same shape as WriteMsgInstall, with the server's LineNumber for the failing statement placed
    ''' right after the caption so the statement can be found in a multi-line batch.
    ''' </summary>
    Public Shared Function WriteMsgInstallSQLFailed(Msg As String, ex As SqlClient.SqlException)
        Dim nme As String = My.Application.Info.ProductName
        Try

            Dim wMsg As String = ""
            Dim wInner As String = ""
            Dim wLineNo As String = ""
            If Not ex Is Nothing Then
                Dim wNo As Integer
                wNo = ex.LineNumber
                wLineNo = wNo.ToString
            End If
            If Not ex Is Nothing Then
                wMsg = ex.Message
            End If
            If Not ex Is Nothing AndAlso Not ex.InnerException Is Nothing Then
                wInner = ex.InnerException.ToString
            End If
            Dim Entry As String() = {Msg, "  Line No: ", wLineNo, ", ", wMsg, ", ", wInner}
            MsgBox(String.Concat(Entry), vbOKOnly, nme)
        Catch unError As Exception
            Dim uinner As String = ""
            If Not unError.InnerException Is Nothing Then
                uinner = unError.InnerException.ToString
            End If
            Dim uEntry As String() = {nme, " Error - unable to write error message ", unError.Message, "  ", uinner}
            MsgBox(String.Concat(uEntry), vbCritical, nme)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Logs first and then displays. The file entry always carries the inner-exception text, while
    ''' the box shows it only when displayInner is True.
    ''' </summary>
    Public Shared Function WriteMsg(Msg As String, ex As Exception, Optional displayInner As Boolean = False)

        Dim nme As String = My.Application.Info.ProductName
        Try
            Dim logFolder As String = My.Settings.errorLogPath
            Dim wMsg As String = ""
            Dim wInner As String = ""

            If Not ex.Message Is Nothing Then
                wMsg = ex.Message
            End If
            If Not ex.InnerException Is Nothing Then
                wInner = ex.InnerException.ToString
            End If
            ' One file per day. The date uses the current culture's month name and
            ' strippedWhiteSpace removes its spaces, so every entry written on the same day
            ' appends to the same file.
            Dim path As String = logFolder & "\" & "ErrorLog_" & strippedWhiteSpace(Now.ToString("d MMMM yyyy")) & ".txt"
            ' AppendText creates the file when it is absent. A missing folder throws here and
            ' lands in the catch, which returns False.
            Using writer As StreamWriter = File.AppendText(path)
                writer.WriteLine(vbCrLf & "Log Entry : ")
                ' The timestamp uses the invariant culture, unlike the file name, so entries read
                ' the same whatever the machine's locale.
                writer.WriteLine("{0}", DateTime.Now.ToString(Globalization.CultureInfo.InvariantCulture))
                Dim logEntry As String = Msg & "," & wMsg & "," & wInner
                writer.WriteLine(logEntry)
                writer.WriteLine("__________________________")
                writer.Flush()
                writer.Close()
            End Using
            ' The box is shown unless the setting is explicitly False.
            If Not My.Settings.ShowErrorMsgBox = False Then
                If displayInner = True Then
                    Dim Entry As String() = {Msg, ", ", wMsg, ", ", wInner}
                    MsgBox(String.Concat(Entry), vbOKOnly, nme)
                Else
                    MsgBox(Msg & ", " & wMsg, vbOKOnly, nme)
                End If

            End If

        Catch unError As Exception
            Dim uinner As String = ""
            If Not unError.InnerException Is Nothing Then
                uinner = unError.InnerException.ToString
            End If
            Dim uEntry As String() = {nme, " Error - unable to write error message ", unError.Message, "  ", uinner}
            MsgBox(String.Concat(uEntry), vbCritical, nme)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Each match of \S* is either a run of non-whitespace or an empty match at a space or at the
    ''' end, so joining the matches drops all whitespace. For example, 'd M y' gives 'd', '', 'M',
    ''' '', 'y', '' and the result 'dMy'.
    ''' </summary>
    Private Shared Function strippedWhiteSpace(ByVal source As String) As String
        Dim result As String = ""

        For Each mat As Match In New Regex("\S*").Matches(source)
            result += mat.ToString
        Next
        Return result

    End Function
End Class
