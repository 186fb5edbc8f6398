Imports System.Windows.Markup

''' <summary>
''' XAML markup extension for a caption: {res:Strings2 ItemNo, 3} gives the StringsLabels text of
''' ItemNo. The number names the column the caption heads and does not change the text. The
''' program's own valrevio.Strings2 helpers are a different class.
''' </summary>
Public Class Strings2
    Inherits MarkupExtension

    Private ReadOnly m_key As String

    Public Sub New(key As String, column As Integer)
        m_key = key
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return StringsLabels.Text(m_key)
    End Function
End Class
