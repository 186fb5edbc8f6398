Imports System.Resources

''' <summary>
''' The StringsLabels resources: captions read by strings, StringsBtn, StringsSrv and the Strings2
''' markup extension.
''' </summary>
Friend Class StringsLabels
    Private Shared ReadOnly res As New ResourceManager("pelrirex.StringsLabels", GetType(StringsLabels).Assembly)

    Friend Shared Function Text(key As String) As String
        Return res.GetString(key)
    End Function
End Class
