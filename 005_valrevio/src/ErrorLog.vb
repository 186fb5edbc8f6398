''' <summary>
''' Records exceptions in a text log under the user's local application data folder and can also
''' show them in a message box. WriteMsg builds the file name from the current time and appends an
''' entry. It then checks the ShowErrorMsgBox setting to decide whether to show a box.
''' getLocalUserErrorLogFilePath creates the log folder on demand, and strippedWhiteSpace keeps the
''' formatted time free of spaces in the file name.
''' </summary>
Public Class ErrorLog

    ''' <summary>
    ''' Returns True once the entry is written and any box is shown, and False if anything in the
    ''' Try block throws; a null ex also lands in the Catch and yields False.
    ''' </summary>
    Public Shared Function WriteMsg(ByVal Msg As String, ByVal ex As Exception, Optional displayInner As Boolean = False) As Object
        Dim ErrMsgCaption As String = My.Application.Info.ProductName

        Try
            Dim LogFilePath As String = getLocalUserErrorLogFilePath()

            Dim innerMsg As String = ""
            Dim innerST As String = ""

            If ex.Message IsNot Nothing Then
                innerMsg = ex.Message
            End If

            If ex.InnerException IsNot Nothing Then
                innerST = ex.InnerException.ToString
            End If

            ' Entries whose formatted time strings match go to the same file, so a date-only
            ' display format gives one file per day.
            Dim fileName As String = LogFilePath & "\ErrorLog_" & strippedWhiteSpace(Now.ToString(settings.getDisplayDateformat)) & ".txt"

            Using sw As System.IO.StreamWriter = System.IO.File.AppendText(fileName)

                Dim logmsg As String
                sw.WriteLine(vbCrLf & "Log Entry : ")
                sw.WriteLine("{0}", DateTime.Now.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ' Fields are joined with commas even when empty, e.g. "Save failed,Timeout," when
                ' there is no inner exception.
                logmsg = Msg & "," & innerMsg & "," & innerST

                'Update the underlying file.
                sw.WriteLine(logmsg)
                sw.WriteLine("__________________________")
                ' Close the stream:
                sw.Flush()
                sw.Close()
            End Using


            If My.Settings.ShowErrorMsgBox = True Then
                If displayInner = True Then
                    MessageBox.Show(Msg & ", " & innerMsg & ", " & innerST, ErrMsgCaption, MessageBoxButton.OK)
                Else
                    MessageBox.Show(Msg & ", " & innerMsg, ErrMsgCaption, MessageBoxButton.OK)
                End If

            End If

            Return True

        Catch mye As Exception
            Dim mainEx As String = ""
            If mye.InnerException IsNot Nothing Then
                mainEx = mye.InnerException.ToString
            End If
            ' If logging itself fails, a critical box reports why instead of rethrowing.
            MsgBox(ErrMsgCaption & " Error - unable to write error message " & mye.Message & "  " & mainEx, MsgBoxStyle.Critical, ErrMsgCaption)
            Return False
        End Try

    End Function

    Public Shared Function getLocalUserErrorLogFilePath() As String
        Dim rv As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), My.Application.Info.ProductName, "error_log")
        If Not My.Computer.FileSystem.DirectoryExists(rv) Then
            My.Computer.FileSystem.CreateDirectory(rv)
        End If
        Return rv
    End Function

    Private Shared Function strippedWhiteSpace(ByVal source As String) As String
        Dim rv As String = ""

        ' Concatenating every run of non-space characters drops all whitespace, so "a b" becomes
        ' "ab".
        Dim rEx As New System.Text.RegularExpressions.Regex("\S*")
        For Each m As System.Text.RegularExpressions.Match In rEx.Matches(source)
            rv = rv & m.ToString
        Next
        Return rv
    End Function

End Class
