''' <summary>
''' Button captions, read in XAML through x:Static.
''' </summary>
Public Class StringsBtn
    Public Shared ReadOnly Property Close As String
        Get
            Return StringsLabels.Text("Close")
        End Get
    End Property
    Public Shared ReadOnly Property Help As String
        Get
            Return StringsLabels.Text("Help")
        End Get
    End Property
End Class
