' Dialog that reinstates a work order, given its ID, through a remote service call. On load it
' shows the item number, order quantity and job number from the work order header. OK calls the
' service and closes the dialog only when the service reports success, and the public Cancel flag
' is False only in that case.
Imports mireto
Imports Microsoft.Win32
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows.Input
Imports System.Windows.Threading
Imports pelrirex

Partial Public Class prod_jobno_reinstate_dlg
    Public Cancel As Boolean = True
    Private m_WorkOrderID As Integer

    Public Sub New(WorkOrderID As Integer)
        InitializeComponent()
        m_WorkOrderID = WorkOrderID

    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        loadWODetails()
        Cancel = True
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If reinstateWO() = False Then Exit Sub
        Cancel = False
        Me.DialogResult = True
    End Sub
    Private Sub loadWODetails()

        Dim dtheader As New DataTable
        dtheader = WOCurrentHeader(m_WorkOrderID)
        ' Any row count other than exactly one, including zero, disables OK and shows a not-found
        ' caption.
        If dtheader.Rows.Count = 1 Then
            txtItemNo.Text = CStr(dtheader.Rows(0).Item("ItemNumber"))
            txtOrderQty.Text = (dtheader.Rows(0).Item("OrderQty")).ToString
            txtJobNo.Text = (dtheader.Rows(0).Item("WorkOrder")).ToString
            txtOrderQty.IsReadOnly = True

        Else
            btnOK.IsEnabled = False
            lblCaptionText.Text = "Customer details not found"
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Cancel = True
        Me.DialogResult = False
    End Sub

    Private Sub txtRejectQty_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        e.Handled = True
    End Sub

    Private Function reinstateWO() As Boolean

        Dim commObj As ICommunicationObject = Nothing
        Try
            Me.Cursor = Cursors.Wait
            Dim numAffectedRecords As Integer
            ' A new channel is created for each call. commObj keeps a reference to it so the catch
            ' block can abort it if the call or the close throws.
            Dim paramo_proProxy = ChannelFactoryS.CreateChannel
            commObj = DirectCast(paramo_proProxy, ICommunicationObject)
            numAffectedRecords = paramo_proProxy.reInstateWorkOrderID(m_WorkOrderID, My.Settings.UserID, m_UserS)
            DirectCast(paramo_proProxy, ICommunicationObject).Close()
            Me.Cursor = Cursors.Arrow

            ' The service's return value decides the outcome: 0 is a plain failure, 11 is reported
            ' as an existing back order, and any other value counts as success.
            If numAffectedRecords = 0 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer()
                Return False
            End If

            If numAffectedRecords = 11 Then
                lblCaptionText.Text = StringsE.TrnFailedAtServer() + "  - Back Order exists"
                Return False
            End If


            lblCaptionText.Text = "Back Order Reinstated"
            ' Invoking an empty action at Background priority lets pending higher-priority work,
            ' such as rendering, run first. The success caption is therefore drawn before
            ' Thread.Sleep blocks the UI thread for one second and the dialog closes.
            Me.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub() Return))
            Thread.Sleep(1000)
            Return True

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            ' The channel is aborted here rather than closed, because a faulted WCF channel cannot
            ' be closed cleanly.
            If commObj IsNot Nothing Then commObj.Abort()
            Dim msg As String = Me.Title + " , Error  - unable to complete  "
            ErrorLog.WriteMsg(msg, ex, False)
            Return False
        End Try

    End Function

    Private Sub OrderQty_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        e.Handled = True
    End Sub
End Class
