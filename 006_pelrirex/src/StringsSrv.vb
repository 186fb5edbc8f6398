Public Class StringsSrv
    ''' <summary>
    ''' The tooltip of the server icon in the status bars.
    ''' </summary>
    Public Shared Function AppType() As String
        Return StringsLabels.Text("AppType")
    End Function
End Class
