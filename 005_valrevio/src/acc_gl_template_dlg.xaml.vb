' Lets the user pick, rename or delete a saved transaction template for one transaction type, then
' returns the chosen template's number and name to the caller through public fields. On load, the
' template index is fetched from the service into a DataTable that backs the list box. Every later
' action maps the list's selected index straight onto a row of that table. Each service call opens
' its own channel, closes it on success and aborts it on an exception, and a server result of 0 is
' reported in the caption.
Option Explicit On
Imports System.ServiceModel.ExceptionDetail
Imports System.Windows.Controls.Primitives
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports gartara
Imports pelrirex
Imports valrevio.globals1
Imports mireto.functions1
Public Class GlTemplateDialog
    ''' <summary>
    ''' Rows shown in ListBox1; item order follows row order because the list is bound to this
    ''' table's default view, which is given no sort or filter here.
    ''' </summary>
    Private dtTempIndex As DataTable = New DataTable("nodata")
    Private m_trnType As Integer
    ''' <summary>
    ''' Set only when OK is pressed with a row selected; otherwise it keeps its prior value (0 by
    ''' default) and templateName keeps its placeholder text.
    ''' </summary>
    Public TemplateID As Integer
    Public templateName As String = "template not found"
    Sub New(ByVal TrnType As Integer)
        InitializeComponent()
        m_trnType = TrnType

    End Sub


    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        loadTemplateIndex()
    End Sub


    ''' <summary>
    ''' Replaces dtTempIndex with the server's index for m_trnType and rebinds the list with nothing
    ''' selected. On any exception the channel is aborted and the error logged, and the list keeps
    ''' its earlier contents.
    ''' </summary>
    Private Sub loadTemplateIndex()
        Dim scSQL As ICompany = Nothing
        Try
            scSQL = ChannelFactoryC.CreateChannel
            dtTempIndex = scSQL.TransactionsTemplateIndex(m_trnType, My.Settings.UserID, m_UserS)
            CType(scSQL, Channels.IChannel).Close()

            ListBox1.ItemContainerStyle = Me.Resources("TemplateListBoxStyle")
            ListBox1.ItemsSource = dtTempIndex.DefaultView
            ListBox1.SelectedIndex = -1
            txtCaptionText.Text = Strings1.RecordsFound(ListBox1.Items.Count)
        Catch ex As Exception
            If scSQL IsNot Nothing Then CType(scSQL, Channels.IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)

        End Try
    End Sub

    Private Sub btnDeleteListBoxItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ListBox1.SelectedIndex < 0 Then Exit Sub
        ' MsgBox yields MsgBoxResult.Ok (1) for OK; the result is held as a String and compared
        ' with 1, so Cancel (2) leaves without calling the server.
        Dim intReturn As String = MsgBox("Delete Template?", MsgBoxStyle.OkCancel, Me.Title)
        If intReturn <> 1 Then
            Exit Sub
        End If
        Dim scSQL As ICompany = Nothing
        Try
            scSQL = ChannelFactoryC.CreateChannel
            Dim rowNo As Integer = ListBox1.SelectedIndex
            ' The name is read before the row is removed because the caption needs it afterwards.
            Dim deletedTemplateName As String = dtTempIndex.Rows(rowNo).Item("Template")

            Dim success As Integer = scSQL.TransactionsTemplateDelete(dtTempIndex.Rows(rowNo).Item("TransactionNo"), dtTempIndex.Rows(rowNo).Item("TypeID"), My.Settings.UserID, m_UserS)
            CType(scSQL, Channels.IChannel).Close()
            ' Zero from the server means the delete did not happen there, so the local row is kept
            ' and the list still matches the server.
            If success = 0 Then
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            ' Removing the row drops it from the bound view at once; AcceptChanges then clears
            ' pending edits on the remaining rows.
            dtTempIndex.Rows.RemoveAt(rowNo)
            dtTempIndex.AcceptChanges()
            txtCaptionText.Text = "Template " & deletedTemplateName & " Deleted"
        Catch ex As Exception
            If scSQL IsNot Nothing Then CType(scSQL, Channels.IChannel).Abort()
            Dim strm As String = Me.Title & " Unable to delete template."
            ErrorLog.WriteMsg(strm, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the edited name of the list's current item: finds its generated container, walks that
    ''' container's visual tree to a ContentPresenter, locates txtListBoxItem inside the
    ''' ListBoxEditable template, and pushes the text into the bound row before sending it to the
    ''' server.
    ''' </summary>
    Private Sub btnUpdateListBox1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim scSQL As ICompany = Nothing
        Try
            Dim bindingExpr As System.Windows.Data.BindingExpression
            Dim item As System.Data.DataRowView = CType(ListBox1.Items.CurrentItem, System.Data.DataRowView)
            Dim container As ListBoxItem = ListBox1.ItemContainerGenerator.ContainerFromItem(item)
            Dim contentPresenter As ContentPresenter = GetObjectOfTypeInVisualTree(Of ContentPresenter)(container)
            Dim myDataTemplate As DataTemplate = Me.Resources("ListBoxEditable")
            Dim myTextBox As TextBox = DirectCast(myDataTemplate.FindName("txtListBoxItem", contentPresenter), TextBox)
            bindingExpr = myTextBox.GetBindingExpression(TextBox.TextProperty)
            ' Writing the text into the row now lets a server rejection be undone below with
            ' RejectChanges on that row.
            bindingExpr.UpdateSource()
            scSQL = ChannelFactoryC.CreateChannel
            Dim rowNo As Integer = ListBox1.SelectedIndex
            Dim intSuccess As Integer = scSQL.TemplateUpdate(dtTempIndex.Rows(rowNo).Item("TransactionNo"), myTextBox.Text, My.Settings.UserID, m_UserS)
            CType(scSQL, Channels.IChannel).Close()
            If intSuccess = 0 Then
                ' Restores the row's previous template name after the server returns 0.
                dtTempIndex.Rows(rowNo).RejectChanges()
                txtCaptionText.Text = StringsE.TrnFailedAtServer
                Exit Sub
            End If
            dtTempIndex.AcceptChanges()
        Catch ex As Exception
            If scSQL IsNot Nothing Then CType(scSQL, Channels.IChannel).Abort()
            Dim strm As String = Me.Title & " Unable to update template."
            ErrorLog.WriteMsg(strm, ex, False)
        End Try
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If ListBox1.SelectedIndex >= 0 Then
            TemplateID = dtTempIndex.Rows(ListBox1.SelectedIndex).Item("TransactionNo")
            templateName = dtTempIndex.Rows(ListBox1.SelectedIndex).Item("Template")
        End If
        Me.DialogResult = True

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Depth-first search in which each child is tested before its own descendants, so the first
    ''' match in child order wins. Returns Nothing when dpob has no children or no descendant is of
    ''' type T.
    ''' </summary>
    Private Function GetObjectOfTypeInVisualTree(Of T As DependencyObject)(ByVal dpob As DependencyObject) As T
        Dim count As Integer = Media.VisualTreeHelper.GetChildrenCount(dpob)
        For i As Integer = 0 To count - 1 Step 1
            Dim child As DependencyObject = Media.VisualTreeHelper.GetChild(dpob, i)
            Dim objVisualChild As T = TryCast(child, T)
            If objVisualChild IsNot Nothing Then
                Return objVisualChild
            End If
            objVisualChild = GetObjectOfTypeInVisualTree(Of T)(child)
            If objVisualChild IsNot Nothing Then
                Return objVisualChild
            End If
        Next
        Return Nothing
    End Function

    Private Sub Page_UnLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Copies the whole index table as text, not just the selected row.
    ''' </summary>
    Private Sub btnCopyToClipBoard_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Clipboard.SetDataObject(Strings2.TableToString(dtTempIndex, True), True)
    End Sub

End Class
