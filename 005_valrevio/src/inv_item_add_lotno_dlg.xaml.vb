' Lets the user attach a lot number to one stock location for one item in three ways: typing a new
' lot number, taking the next system number, or linking a lot that already exists. On load, the
' dialog reads the location header, fills the fields, and calls modeSetup to choose a mode. It
' uses existing-lot mode when the location already carries a LotID, and new-record mode otherwise.
' saveNew inserts the lot through the operations service and then links it to the location with
' updateLocation, while delete and update send unlink or link actions through the same
' LotHeaderUpdate call. The caller reads the outcome from returnLotID and returnLotNo, and Option
' Compare Text makes string checks such as the "required" test case-insensitive.
Option Compare Text
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class LotNoEntryDialog

    ''' <summary>
    ''' LotID of the lot linked to the location; it decides the mode that modeSetup picks, and it
    ''' stays 0 when the location has no lot or could not be read.
    ''' </summary>
    Private m_LotID As Integer
    Private m_LocationID As Integer, m_itemNumber As String, m_itemDesc As String
    ''' <summary>
    ''' True in existing-lot mode or after a successful insert; btnOK_Click asks for confirmation
    ''' only while it is False.
    ''' </summary>
    Private m_isNewRecordSaved As Boolean = False
    ''' <summary>
    ''' Read by the caller after the dialog closes; they stay 0 and "" until a location's lot is
    ''' loaded or a new lot is saved, and a delete resets them.
    ''' </summary>
    Public returnLotID As Integer, returnLotNo As String = ""
    ''' <summary>
    ''' When True, a lot may be assigned only if LocStock + RStock for the location is zero.
    ''' </summary>
    Private m_EmptyLocationRequired As Boolean = False
    ''' <summary>
    ''' Only stores the arguments; all service calls wait for Page_Loaded.
    ''' </summary>
    Public Sub New(ByVal LocationID As Integer, ByVal ItemNumber As String, ByVal ItemDesc As String, ByVal emptyLocationRequired As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        m_LocationID = LocationID
        m_itemNumber = ItemNumber
        m_itemDesc = ItemDesc
        m_EmptyLocationRequired = emptyLocationRequired
    End Sub
    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Title = "Update Lot No for: " & m_itemNumber & "  " & m_itemDesc
        locationSetUp()
        getCurrentSystemNo()
        txtLotNo.Focus()
    End Sub
    Private Sub locationSetUp()
        If m_LocationID > 0 Then
            Dim dtLoc As DataTable = getLocationHeader()
            If dtLoc.Rows.Count = 1 Then
                ' Shows on-hand plus other stock as a whole number with group separators, e.g.
                ' LocStock 1200 and RStock 34 give "1,234".
                lblTotalStock.Text = Convert.ToDecimal(dtLoc.Rows(0).Item("LocStock") + dtLoc.Rows(0).Item("RStock")).ToString("N0")
                ' A LotID of 0 here means the location has no lot yet, so modeSetup below chooses
                ' new-record mode.
                m_LotID = dtLoc.Rows(0).Item("LotID")
                returnLotID = dtLoc.Rows(0).Item("LotID")
                returnLotNo = dtLoc.Rows(0).Item("LotNo")
                txtLotNo.Text = dtLoc.Rows(0).Item("LotNo")
                txtWarehouse.Text = dtLoc.Rows(0).Item("Warehouse")
                txtLocation.Text = dtLoc.Rows(0).Item("Location")

                ' Only a warning on load; saveNew and btngetLotNo_Click check the stock again
                ' before anything is saved.
                If m_EmptyLocationRequired = True Then
                    If dtLoc.Rows(0).Item("LocStock") + dtLoc.Rows(0).Item("RStock") > 0 Then
                        txtLotNo.Background = Brushes.Yellow
                        lblCaptionText.Text = "Empty Location required"
                        txtLotNo.ToolTip = lblCaptionText.Text
                    End If
                End If
            Else
                ' Reached when the lookup returns no row or more than one; m_LotID stays 0.
                lblTotalStock.Text = ""
            End If
        End If
        ' Runs even when m_LocationID is 0, which leaves the dialog in new-record mode.
        modeSetup(m_LotID)

    End Sub
    Private Sub getCurrentSystemNo()
        ' Passes True and only displays the result; btngetLotNo_Click passes False and uses the
        ' returned number as the new lot number itself.
        Dim cF As gartara.ICompany = globals1.ChannelFactoryC.CreateChannel
        txtLotNoSystemCurrent.Text = cF.LotNoGetNextSystem(My.Settings.AccountID, True, My.Settings.UserID, globals1.m_UserS)
        CType(cF, IChannel).Close()
    End Sub
    Private Sub modeSetup(ByVal LotID As Integer)
        ' Existing lot: the lot number is locked and only delete is offered, since the location
        ' can hold just one lot.
        If LotID > 0 Then 'existing record
            btnUpdateLocation.Visibility = Visibility.Collapsed
            btnSaveNew.Visibility = Visibility.Collapsed
            btngetLotNo.Visibility = Visibility.Collapsed
            sep2.Visibility = Visibility.Collapsed
            sep3.Visibility = Visibility.Collapsed
            btnDelete.Visibility = Visibility.Visible
            m_isNewRecordSaved = True

            txtLotNo.IsReadOnly = True
            txtLotNo.Background = Brushes.WhiteSmoke
        Else 'new record
            btnSaveNew.Visibility = Visibility.Visible
            btngetLotNo.Visibility = Visibility.Visible
            sep2.Visibility = Visibility.Collapsed
            sep3.Visibility = Visibility.Collapsed
            btnDelete.Visibility = Visibility.Collapsed
            btnUpdateLocation.Visibility = Visibility.Collapsed
            lblCaptionText.Text = "New Record"
            m_isNewRecordSaved = False
            txtLotNo.IsReadOnly = False
            txtLotNo.Background = Brushes.White

        End If
    End Sub
    Private Sub btngetLotNo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' These checks mirror the ones in saveNew, so a system number is not requested for a
            ' location that would be rejected anyway.
            If m_LocationID = 0 Then
                MessageBox.Show("No location specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Dim dtLoc As DataTable = getLocationHeader()
            If dtLoc.Rows.Count = 0 Then
                txtLotNo.Background = Brushes.Yellow
                lblCaptionText.Text = "Location does not exist"
                txtLotNo.ToolTip = lblCaptionText.Text
                Exit Sub
            End If

            ' A positive LotID means the location is already linked to a lot.
            If dtLoc.Rows(0).Item("LotID") > 0 Then
                txtLotNo.Background = Brushes.Yellow
                lblCaptionText.Text = "Location already has a Lot No"
                txtLotNo.ToolTip = lblCaptionText.Text
                Exit Sub
            End If

            If m_EmptyLocationRequired = True Then
                If dtLoc.Rows(0).Item("LocStock") + dtLoc.Rows(0).Item("RStock") > 0 Then
                    txtLotNo.Background = Brushes.Yellow
                    lblCaptionText.Text = "Empty Location required"
                    txtLotNo.ToolTip = lblCaptionText.Text
                    Exit Sub
                End If
            End If

            Me.Cursor = Input.Cursors.Wait
            Dim cF As gartara.ICompany = globals1.ChannelFactoryC.CreateChannel
            txtLotNo.Text = cF.LotNoGetNextSystem(My.Settings.AccountID, False, My.Settings.UserID, globals1.m_UserS)
            CType(cF, IChannel).Close()
            Me.Cursor = Cursors.Arrow

            ' Keeps the current-number display in step with the number just taken, then saveNew
            ' validates and inserts it.
            txtLotNoSystemCurrent.Text = txtLotNo.Text
            saveNew()
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to get no "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim ret As Integer
        Dim op As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
        ' LotID 0 with "delete_location" unlinks the lot from this location; a result of 0 is
        ' treated as failure.
        ret = op.LotHeaderUpdate(0, m_LocationID, "", "", "delete_location", My.Settings.UserID, globals1.m_UserS)
        CType(op, IChannel).Close()
        If ret = 0 Then
            Me.lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
        Else
            ' Cleared so the caller sees that the location no longer has a lot; the on-screen mode
            ' is left unchanged.
            returnLotID = 0
            returnLotNo = ""
            Me.lblCaptionText.Text = pelrirex.Strings1.RecordUpdated()
        End If


    End Sub
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If m_LocationID = 0 Then
            MessageBox.Show("No location specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        txtLotNo.Background = Brushes.White
        txtLotNo.ToolTip = ""

        Dim dt As New DataTable
        ' Unlike saveNew, an existing lot is required here: no matching row means the typed number
        ' cannot be linked.
        dt = Functions1.LotNoVerify(txtLotNo.Text, 0).Copy

        If dt.Rows.Count = 0 Then
            txtLotNo.Background = Brushes.Yellow
            lblCaptionText.Text = "Invalid Lot No"
            txtLotNo.ToolTip = lblCaptionText.Text
            Exit Sub
        End If
        Dim LotID As Integer = dt.Rows(0).Item("LotID")

        Dim ret As Integer
        Dim op As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
        ret = op.LotHeaderUpdate(LotID, m_LocationID, "", "", "update_location", My.Settings.UserID, globals1.m_UserS)
        CType(op, IChannel).Close()
        If ret = 0 Then
            Me.lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()

        ElseIf ret = -99 Then
            Me.lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer() & " - cannot overwrite existing Lot No"

        Else
            Me.lblCaptionText.Text = pelrirex.Strings1.RecordUpdated()
        End If
    End Sub
    Private Sub txtLotNo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' In WPF Key.Return and Key.Enter share one value, so any Enter press saves; Handled stops
        ' the key from reaching other handlers.
        If e.Key = Key.Return Or e.Key = Key.Enter Or e.Key = Key.Return Then
            saveNew()
            e.Handled = True
        End If
    End Sub
    Private Sub btnSaveNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        saveNew()

    End Sub
    ''' <summary>
    ''' Checks run in a fixed order before the insert: location given, text present, lot number
    ''' unused, location exists, location has no lot yet, and the location is empty when required.
    ''' The first check that fails marks the box yellow and stops.
    ''' </summary>
    Private Sub saveNew()
        txtLotNo.Background = Brushes.White
        txtLotNo.ToolTip = Nothing
        If m_LocationID = 0 Then
            MessageBox.Show("No location specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If txtLotNo.Text = "" Then
            txtLotNo.Background = Brushes.Yellow
            txtLotNo.ToolTip = "Lot No required"
            lblCaptionText.Text = txtLotNo.ToolTip
            Exit Sub
        End If

        Dim LotID As Integer
        Try
            Dim dt As New DataTable
            dt = Functions1.LotNoVerify(txtLotNo.Text, 0)

            ' Any row from LotNoVerify means the lot number already exists, so it cannot be
            ' inserted again.
            If dt.Rows.Count > 0 Then
                txtLotNo.Background = Brushes.Yellow
                lblCaptionText.Text = "Lot No in use"
                txtLotNo.ToolTip = lblCaptionText.Text
                Exit Sub
            End If

            Dim dtLoc As DataTable = getLocationHeader()
            If dtLoc.Rows.Count = 0 Then
                txtLotNo.Background = Brushes.Yellow
                lblCaptionText.Text = "Location does not exist"
                Exit Sub
            End If

            If dtLoc.Rows(0).Item("LotID") > 0 Then
                txtLotNo.Background = Brushes.Yellow
                lblCaptionText.Text = "Location already has a Lot No"
                txtLotNo.ToolTip = lblCaptionText.Text
                Exit Sub
            End If


            If m_EmptyLocationRequired = True Then
                If dtLoc.Rows(0).Item("LocStock") + dtLoc.Rows(0).Item("RStock") > 0 Then
                    txtLotNo.Background = Brushes.Yellow
                    lblCaptionText.Text = "Empty Location required"
                    txtLotNo.ToolTip = lblCaptionText.Text
                    Exit Sub
                End If
            End If


            Dim op As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
            ' Inserts the lot for the item with location 0 and returns the new LotID, or 0 on
            ' failure; the location link is made afterwards by updateLocation.
            LotID = op.LotHeaderUpdate(0, 0, m_itemNumber, txtLotNo.Text, "insert", My.Settings.UserID, globals1.m_UserS)
            CType(op, IChannel).Close()
            If LotID = 0 Then
                Me.lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
                Exit Sub
            End If
            ' Set before the link step, so the caller gets the new lot even if linking fails.
            returnLotNo = txtLotNo.Text
            returnLotID = LotID
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToSaveRecord(Me.Title), ex, False)
            Exit Sub
        End Try
        ' modeSetup with the new positive LotID switches to existing-lot mode and locks the text
        ' box; the caption set by updateLocation then replaces RecordUpdated.
        modeSetup(LotID)
        lblCaptionText.Text = pelrirex.Strings1.RecordUpdated()

        updateLocation(LotID)

    End Sub

    ''' <summary>
    ''' Links a lot that already exists, found by its typed number, to this location.
    ''' </summary>
    Private Sub btnUpdateLocation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)


        txtLotNo.Background = Brushes.White
        txtLotNo.ToolTip = Nothing

        ' A text of "required" in any letter case exits without a message.
        If txtLotNo.Text = "required" Then
            Exit Sub
        End If
        If m_LocationID = 0 Then
            MessageBox.Show("No location specified", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If txtLotNo.Text = "" Then
            txtLotNo.Background = Brushes.Yellow
            txtLotNo.ToolTip = "Lot No required"
            lblCaptionText.Text = txtLotNo.ToolTip
            Exit Sub
        End If
        Try
            Dim dt As New DataTable
            dt = Functions1.LotNoVerify(txtLotNo.Text, 0)

            If dt.Rows.Count = 0 Then
                txtLotNo.Background = Brushes.Yellow
                lblCaptionText.Text = "Lot No not found"
                txtLotNo.ToolTip = lblCaptionText.Text
                Exit Sub
            End If
            ' Stored in m_LotID so that modeSetup switches to existing-lot mode; that switch
            ' happens even when updateLocation reports a server failure.
            m_LotID = dt.Rows(0).Item("LotID")
            updateLocation(m_LotID)
            modeSetup(m_LotID)
        Catch ex As Exception
            Dim msg As String = Me.Title & " , Error  - unable to update location  "
            ErrorLog.WriteMsg(msg, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by saveNew and btnUpdateLocation_Click. A result of 0 means failure, -99 means the
    ''' location already has another lot, and any other value means success.
    ''' </summary>
    Private Sub updateLocation(ByVal LotID As Integer)

        Dim ret As Integer
        Dim op As gartara.IOperations = globals2.ChannelFactoryOp.CreateChannel
        ret = op.LotHeaderUpdate(LotID, m_LocationID, "", "", "update_location", My.Settings.UserID, globals1.m_UserS)
        CType(op, IChannel).Close()
        If ret = 0 Then
            Me.lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer()
        ElseIf ret = -99 Then
            Me.lblCaptionText.Text = pelrirex.StringsE.TrnFailedAtServer() & " - cannot overwrite existing Lot No"
        Else
            Me.lblCaptionText.Text = pelrirex.Strings1.RecordUpdated()
        End If

    End Sub
    Private Function getLocationHeader() As DataTable

        Dim cF As gartara.ICompany = globals1.ChannelFactoryC.CreateChannel
        ' Filters by location ID only; callers read the LotID, LotNo, LocStock, RStock, Warehouse
        ' and Location columns from the result.
        getLocationHeader = cF.ItemLocationVerify("", "", 0, m_LocationID, My.Settings.UserID, globals1.m_UserS)
        CType(cF, IChannel).Close()

    End Function
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Prompts only in new-record mode with text typed; existing-lot mode has already set
        ' m_isNewRecordSaved to True.
        If m_isNewRecordSaved = False And txtLotNo.Text.Length > 0 Then
            Dim ans As String = MsgBox("Lot No not saved? ", MsgBoxStyle.OkCancel, Me.Title)
            If ans = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If
        ' Setting DialogResult closes the window when it was shown with ShowDialog, and the caller
        ' can then read returnLotID and returnLotNo.
        Me.DialogResult = True
    End Sub
    Private Sub Page_UnLoaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        saveIndexes()
    End Sub
    Private Sub saveIndexes()
        Try

        Catch ex As Exception

        End Try
    End Sub


End Class
