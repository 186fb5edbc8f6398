Imports gartara

''' <summary>
''' Batch orders: the jobs allocated to batches (rptloadBatchedOrders 1, current batches, or with
''' Completed 2, completed ones) raised in the chosen period, for one item when m_ItemNumber is set.
''' Opened to allocate a job (m_JobNoID, m_JobNo, m_OrderQty of item m_ItemNumber) it adds that job
''' to the batch of the selected line; opened to maintain the batches it takes the selected job out
''' of its batch.
''' </summary>
Partial Public Class StockOrderPage
    Public m_ItemNumber As String = ""
    Public m_JobNo As String = ""
    Public m_JobNoID As Integer
    Public m_OrderQty As Integer
    Private ReadOnly m_allocateJob As Boolean
    Private ReadOnly m_maintainBatches As Boolean
    Private dtRecords As New DataTable

    Public Sub New(allocateJob As Boolean, maintainBatches As Boolean)
        InitializeComponent()
        m_allocateJob = allocateJob
        m_maintainBatches = maintainBatches
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        btnAddToBatch.Visibility = If(m_allocateJob, Visibility.Visible, Visibility.Collapsed)
        btnRemoveFromBatch.Visibility = If(m_maintainBatches, Visibility.Visible, Visibility.Collapsed)
        ' A job joins a current batch of its own item.
        chkCompleted.IsEnabled = Not m_allocateJob
        txtItemNumber.IsReadOnly = m_allocateJob
        If m_allocateJob Then txtJob.Text = "Job " & m_JobNo & "   Item " & m_ItemNumber & "   Quantity " & m_OrderQty.ToString
        txtItemNumber.Text = m_ItemNumber
        DatePickerFrom.SelectedDate = Now.AddMonths(-6)
        DatePickerTill.SelectedDate = Now
        loadPage()
    End Sub

    Private Sub loadPage()
        Dim gl As New serviceDataContracts.glData
        If Not settings.DateInterval(DatePickerTill, gl) Then Exit Sub
        gl.fromDate = DatePickerFrom.SelectedDate.GetValueOrDefault(gl.fromDate).Date
        Try
            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            dtRecords = op.rptloadBatchedOrders(If(chkCompleted.IsChecked, 2, 1), gl, txtItemNumber.Text.Trim, My.Settings.UserID, m_UserS)
            CType(op, System.ServiceModel.ICommunicationObject).Close()
            dgRecords.ItemsSource = dtRecords.DefaultView
            txtCaptionText.Text = pelrirex.Strings1.RecordsFound(dtRecords.Rows.Count)
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    Private Sub btnAddToBatch_Click(sender As Object, e As RoutedEventArgs)
        Dim row As DataRowView = selectedLine("Select a line of the batch to join")
        If row IsNot Nothing Then updateBatch(Function(op) op.BatchAddJobAllocation(m_JobNoID, CInt(row("BatchID")), My.Settings.UserID, m_UserS))
    End Sub

    Private Sub btnRemoveFromBatch_Click(sender As Object, e As RoutedEventArgs)
        Dim row As DataRowView = selectedLine("Select the job to take out of its batch")
        If row IsNot Nothing Then updateBatch(Function(op) op.BatchRemoveJobAllocation(CInt(row("JobNoID")), My.Settings.UserID, m_UserS))
    End Sub

    Private Function selectedLine(prompt As String) As DataRowView
        Dim row As DataRowView = TryCast(dgRecords.SelectedItem, DataRowView)
        If row Is Nothing Then txtCaptionText.Text = prompt
        Return row
    End Function

    ''' <summary>
    ''' Runs one batch update; the server answers 0 when it failed. The list is reloaded after a
    ''' successful one.
    ''' </summary>
    Private Sub updateBatch(update As Func(Of IOperations, Integer))
        Try
            Cursor = Cursors.Wait
            Dim op As IOperations = ChannelFactoryOp.CreateChannel
            Dim result As Integer = update(op)
            CType(op, System.ServiceModel.ICommunicationObject).Close()
            Cursor = Cursors.Arrow
            If result = 0 Then
                txtCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer
                Exit Sub
            End If
            loadPage()
            txtCaptionText.Text = pelrirex.Strings1.RecordUpdated
        Catch ex As Exception
            Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToUpdateRecord(Title), ex, False)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        loadPage()
    End Sub
End Class
