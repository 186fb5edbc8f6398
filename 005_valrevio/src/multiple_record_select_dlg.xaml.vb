' Shows a table of search results supplied by the caller and returns the ID of the row the user
' picks. The constructor stores the table and the search text. On load the window is titled with
' that text, and the list is bound to the table's default view, keyed on the "RecordID" column. OK
' copies the selected key into returnKeyID and closes with true. A copy button puts the first two
' columns of every listed row on the clipboard.
Imports System.Windows
Imports System.Windows.Controls
Imports pelrirex

Partial Public Class multiple_record_select_dlg
Private m_dtSelect As New DataTable
''' <summary>
''' Stays 0 unless a row is selected when OK is pressed; OK closes with true either way.
''' </summary>
Public returnKeyID As Integer
Private m_SearchKey As String = ""

Public Sub New(ByVal dtSelect As DataTable, ByVal SearchKey As String)
    InitializeComponent()
    m_dtSelect = dtSelect
    m_SearchKey = SearchKey
End Sub
Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Me.Title = "Search Results for: " & m_SearchKey
    getSelectDisplay()
End Sub

Private Sub getSelectDisplay()
    Dim ioperation = ChannelFactoryOp.CreateChannel
    lv1.SelectedValuePath = "RecordID"
    lv1.ItemsSource = m_dtSelect.DefaultView
    ioperation.Close()
    lblCaptionText.Text = Strings1.RecordsFound(lv1.Items.Count)
End Sub

Private Sub lv1_SelectionChanged(ByVal Sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
    ' Marking the event handled stops the selection change from bubbling to parent elements.
    e.Handled = True
End Sub

Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
    Me.DialogResult = False
End Sub
Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
End Sub

Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
    If lv1.SelectedIndex >= 0 Then
        ' SelectedValue is the row's RecordID, parsed through its string form; a non-numeric value
        ' would throw here.
        returnKeyID = CInt(lv1.SelectedValue.ToString)
    End If
    Me.DialogResult = True
End Sub

Private Sub btnCopyToClipBoard_Click(sender As Object, e As RoutedEventArgs)
    Dim tmpstr As String = String.Empty
    For Each row As DataRowView In lv1.Items
        ' A row holding 12 and "Widget" gives the line "12, Widget"; columns after the second are
        ' left out.
        tmpstr = tmpstr & row(0).ToString & ", " & row(1).ToString
        tmpstr = tmpstr & Environment.NewLine

    Next
    System.Windows.Clipboard.SetText(tmpstr)
End Sub

End Class
