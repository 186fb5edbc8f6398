' Dialog that asks for one required line of text. OK closes it only when the box is non-empty, and
' otherwise marks the box yellow with a Required tooltip. Cancel also closes it, but sets the
' public Cancel flag instead of a false dialog result.
Option Compare Text
Imports System.Windows.Media
Imports System.Data.SqlClient
Imports pelrirex.paramo_res


Public Class cmp_return_string_dlg
    Public Cancel As Boolean = False
    Public Sub New()
         InitializeComponent()
        textBox1.Background = Brushes.White
    End Sub
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        textBox1.Background = Brushes.White
        Cancel = False
         End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        textBox1.Background = Brushes.White
        Dim ok As Boolean = True
        If textBox1.Text = "" Then
            textBox1.ToolTip = "Required"
            textBox1.Background = Brushes.Yellow
            ok = False
        End If
        If ok = True Then
            Me.DialogResult = True
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' DialogResult is True for both buttons, so callers must check Cancel to tell them apart.
        Cancel = True
        Me.DialogResult = True
    End Sub
End Class
