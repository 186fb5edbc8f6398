' Shows the items that match a search string in a list and returns the chosen item number. The
' constructor stores the string. Page_Loaded puts it in the title and fetches matches through a
' service channel into lv1. OK copies the selected row's ItemNumber into returnItemNo. The copy
' button puts the first two columns of every row on the clipboard.
Option Compare Text

Imports System.Windows
Imports System.ServiceModel

Class inv_find_item_dlg
    Dim m_findstring As String
    ''' <summary>
    ''' Stays "" after Cancel, or after OK with no row selected.
    ''' </summary>
    Public returnItemNo As String = ""
     

    Public Sub New(ByVal findString As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_findstring = findString

    End Sub

    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.Title = "Search Results for: " & m_findstring
        getandDisplaySearchString()


    End Sub

    Private Sub getandDisplaySearchString()

        ' A new channel per search. It is closed on success and aborted on failure, since a
        ' faulted channel cannot close cleanly.
        Dim clientop = globals2.ChannelFactoryOp.CreateChannel()

        ' Makes SelectedValue return the ItemNumber column of the chosen row.
        lv1.SelectedValuePath = "ItemNumber"

        Try
            lv1.ItemsSource = clientop.ItemMatch(m_findstring, My.Settings.UserID, globals1.m_UserS).DefaultView()

            CType(clientop, ICommunicationObject).Close() 'close the inventory client connection
        Catch ex As Exception
            CType(clientop, ICommunicationObject).Abort()
            ' The logged title already holds the search string because Page_Loaded set it first.
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Me.Title), ex, False)
        End Try

        ' Runs after a failure too; the count is then zero because ItemsSource was never set.
        lblCaptionText.Text = pelrirex.Strings1.RecordsFound(lv1.Items.Count)

    End Sub

    Private Sub lv1_SelectionChanged(ByVal Sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

       
        ' Stops the selection event from bubbling to parent elements.
        e.Handled = True

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If lv1.SelectedIndex >= 0 Then
            returnItemNo = lv1.SelectedValue.ToString
        End If
        ' Returns True even with nothing selected, so callers must check returnItemNo for "".
        Me.DialogResult = True
    End Sub

    Private Sub btnCopyToClipBoard_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim str As String = String.Empty

        ' Reads columns 0 and 1 by position, producing one "first, second" line per row.
        For Each dv As DataRowView In lv1.Items
            str &= dv.Item(0).ToString & ", " & dv.Item(1).ToString
            str &= System.Environment.NewLine
        Next
        Clipboard.SetText(str)
    End Sub

End Class
