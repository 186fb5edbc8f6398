' Records a new stock take on the server: the reference box starts as "New Stock Take", and OK
' sends that text through a service channel as an insert. Only a successful save closes the dialog
' with a true result, while Cancel closes it with false. A server result below 99 leaves the
' dialog open with a caption message. An exception aborts the channel, is logged and also keeps
' the dialog open.
Imports System.Windows
Imports System.Windows.Media
Imports pelrirex

Partial Public Class InvStocktakeDlg
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        txtReference.Text = "New Stock Take"
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' On failure saveTransaction has already set the caption or logged the error, so the
        ' dialog stays open for another try.
        If saveTransaction() = False Then Exit Sub
        lblCaptionText.Text = Strings1.TransactionSaved
        Me.DialogResult = True
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub
    Private Function saveTransaction() As Boolean
        txtReference.Background = Brushes.White
        Dim result As Integer
        Dim ioperation As gartara.IOperations = Nothing
        Try
            ioperation = ChannelFactoryOp.CreateChannel
            ' The two leading zeros and "insert" make the server create a new record rather than
            ' update one.
            result = ioperation.StockTakeRecordUpdate(0, 0, txtReference.Text, "insert", My.Settings.UserID, globals1.m_UserS)
            ioperation.Close()
            ' Any result below 99 counts as a server failure, so 98 fails while 99 or more
            ' succeeds.
            If result < 99 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer
                Return False
            End If
        Catch ex As Exception
            ' The channel is aborted rather than closed, since Close can throw again on a faulted
            ' channel.
            If ioperation IsNot Nothing Then CType(ioperation, System.ServiceModel.ICommunicationObject).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToSaveTransaction(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function
    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub

End Class
