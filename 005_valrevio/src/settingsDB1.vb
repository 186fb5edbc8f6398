''' <summary>
''' Reduces a path to its bare file name, e.g. "C:\db\x.mdf" gives "x".
''' </summary>
Public Class settingsDB1

    Public Shared Function DBFileName(ByVal filename As String) As String
        Dim t As String
        t = IO.Path.GetFileName(filename)
        Return IO.Path.GetFileNameWithoutExtension(t)
    End Function

End Class
