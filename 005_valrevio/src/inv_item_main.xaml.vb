' Shows and edits the details of one inventory item, or lays out an empty form for a new item when
' the item number is "newrecordmode". Page_Loaded restores per-page settings from the registry and
' the saved search index file, labels the measurement fields with the configured units, and then
' passes the item number to getItemSetUp. modeSetup and loadValueRanges both branch on the same
' "newrecordmode" value, and Option Compare Text makes those string comparisons case-insensitive.
' A Navigating handler calls HasUpdatedRow, which asks for confirmation before the page is left
' with an edited record.
Option Compare Text

Imports pelrirex.Strings
Imports pelrirex.StringsE

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports pelrirex
Imports System.ComponentModel
Imports valrevio.Application_Variables
Imports valrevio.ActiveControlLogic
Imports System.Data
Imports valrevio.NumericValidationRule
Imports System.Windows.Navigation
Imports valrevio.dl_sp1

Partial Public Class ItemDetailsPage
    Inherits System.Windows.Controls.Page

#Region "Declarations"

    ''' <summary>
    ''' HasUpdatedRow looks at the first row of this set's first table. loadValueRanges accepts its
    ''' changes, so values written during binding do not count as user edits.
    ''' </summary>
    Dim dsIndex As New DataSet
    Dim dtSilo As New DataTable
    Dim _loadingPhase As Integer
    Dim _pageCount As Integer
    Dim _initialized As Integer
    ''' <summary>
    ''' Holds the item number given to the constructor, or the "newrecordmode" value that switches
    ''' the page into new-record layout.
    ''' </summary>
    Dim m_itemno As String = String.Empty
    Dim m_navigationService As NavigationService
    Dim m_imageIndex As Integer = 0
    ''' <summary>
    ''' Becomes True after the first successful loadValueRanges, so the lookup lists are built only
    ''' once per page instance.
    ''' </summary>
    Dim m_AttributesLoaded As Boolean = False

    Dim fromDate As DateTime = Now
    Dim tillDate As DateTime = Now

    Dim dsRecords As DataSet


#End Region

#Region "Constructor"

    Public Sub New(ByVal itemNo As String)

        MyBase.New()

        m_itemno = itemNo
        ' This call is required by the designer.
        InitializeComponent()

    End Sub
#End Region

#Region "WindowLoad"

    Private Sub Page_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The settings and item setup run only when the page is not kept alive. The navigation
        ' handler further down is attached on every load.
        If Me.KeepAlive = False Then
            ' _initialized is 0 while the saved settings are applied and is set to 1 just before
            ' the item is set up.
            _initialized = 0

            statBarSettings()

            loadInvStat99()  'loads user saved index (if exists)
            lblItemWeight.Text = "Weight " & My.Settings.MassUnit
            lblItemGrossWeight.Text = "Gr Weight " & My.Settings.MassUnit
            lblDimHeight.Text = "Height " & My.Settings.DimensionUnit
            lblDimWidth.Text = "Width " & My.Settings.DimensionUnit
            lblDimLength.Text = "Length " & My.Settings.DimensionUnit

            _initialized = 1
            getItemSetUp(m_itemno)
        End If

        m_navigationService = Me.NavigationService

        ' The service is stored in a field so the Navigating handler can be attached to the page's
        ' current navigation service.
        AddHandler m_navigationService.Navigating, AddressOf Me.NavigationService_Navigating

    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' A Cancel answer keeps the user on the page. An OK answer, or no pending change, lets the
        ' navigation continue.
        If Me.HasUpdatedRow() = MessageBoxResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    Private Sub statBarSettings()

        ' Opens a writable subkey named after the page under the current user's software key. If
        ' the key is absent, the tab and checkboxes keep their XAML defaults.
        Dim rk5 As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If Not rk5 Is Nothing Then
            ' Each GetValue falls back to 0 when the value is missing, giving the first tab and
            ' unchecked month boxes.
            tab1.SelectedIndex = Convert.ToInt32(rk5.GetValue("pos", 0))
            chkMonthInterval.IsChecked = Convert.ToBoolean(rk5.GetValue("month", 0))
            chkMonthIntervalsales.IsChecked = Convert.ToBoolean(rk5.GetValue("month_sales", 0))
            rk5.Close()
        End If


        setDateFormat1()
        setDateFormatSales1()

        ' Both transaction date pickers start at the current date and time, whatever date format
        ' was just applied.
        DatePickerTransaction.SelectedDate = Now
        DatePickerTransactionSales.SelectedDate = Now


    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        getHelpFile()
    End Sub
    Private Sub getHelpFile()
        Dim window As New ManualWindow(UserManual.InventoryIndex, Me.WindowTitle)
        window.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        window.Show()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Goes back if the journal has an earlier entry. Otherwise the page's Parent must be a
        ' Window for the cast and Close to work.
        If Me.NavigationService.CanGoBack = True Then
            Me.NavigationService.GoBack()
        Else
            Dim mainWindow As Window = CType(Me.Parent, Window)
            mainWindow.Close()
        End If

    End Sub

#End Region



#Region "MainNavigation"
    '****************************************************************************************
    '
    '   Asks the user to confirm leaving the page when the current record has unsaved changes.
    ' 
    '****************************************************************************************
    Private Function HasUpdatedRow() As MessageBoxResult

        Dim index As Integer = 0
        Dim hasChanges As Boolean = False
        ' With no tables loaded there is nothing to lose, so OK is returned without asking.
        If dsIndex.Tables.Count = 0 Then Return MessageBoxResult.OK
        If dsIndex.Tables(index).Rows.Count > 0 Then
            ' Only row 0 of table 0 is checked, and only for the Modified state. Added rows and
            ' later rows do not trigger the prompt.
            If dsIndex.Tables(index).Rows(0).RowState = DataRowState.Modified Then
                hasChanges = True
            End If
        End If

        If hasChanges = True Then
            ' Returns the user's OK or Cancel choice unchanged to the Navigating handler.
            Return MessageBox.Show(pelrirex.Strings1.ChangesHaveNotBeenSavedl(), Me.Title, MessageBoxButton.OKCancel, _
                            MessageBoxImage.Question)
        Else
            Return MessageBoxResult.OK
        End If

    End Function
#End Region

#Region "Default Table Settings"

    ''' <summary>
    ''' An existing item gets a read-only, borderless, gray item number box with Update and Delete
    ''' shown. "newrecordmode" gets an editable bordered box with only Save New shown.
    ''' </summary>
    Private Sub modeSetup(ByVal itemno As String)

        If itemno <> "newrecordmode" Then
            btnNewRecordMode.Visibility = Visibility.Visible
            sepNewRecordMode.Visibility = Visibility.Visible

            txtSelectedItem.Foreground = Brushes.Gray
            txtSelectedItem.MinWidth = 100
            txtSelectedItem.BorderThickness = New Thickness(0)
            txtSelectedItemDesc.BorderThickness = New Thickness(0)
            btnSaveNew.Visibility = Visibility.Collapsed
            sep1.Visibility = Visibility.Collapsed

            btnUpdate.Visibility = Visibility.Visible
            sep2.Visibility = Visibility.Visible
            btnDelete.Visibility = Visibility.Visible

            txtSelectedItem.IsReadOnly = True
            txtCaptionText.Text = "Ready"
            cmbSearchIndex.Focus()
        Else
            'new record mode
            loadKeys1()
            btnNewRecordMode.Visibility = Visibility.Hidden
            sepNewRecordMode.Visibility = Visibility.Hidden

            txtSelectedItem.Foreground = Brushes.Black
            ' New records always start on the first tab, regardless of the tab restored in
            ' statBarSettings.
            tab1.SelectedIndex = 0
            txtSelectedItem.MinWidth = 175
            txtSelectedItem.BorderThickness = New Thickness(1)
            txtSelectedItemDesc.BorderThickness = New Thickness(1)
            btnSaveNew.Visibility = Visibility.Visible
            sep1.Visibility = Visibility.Collapsed

            btnUpdate.Visibility = Visibility.Collapsed
            sep2.Visibility = Visibility.Collapsed
            btnDelete.Visibility = Visibility.Collapsed

            txtSelectedItem.ToolTip = Strings1.RecordNewRecordMode()

            txtCaptionText.Text = Strings1.RecordNewRecordMode()
            setDefaultZeros()

            txtSelectedItem.IsReadOnly = False
            txtSelectedItem.Focus()
        End If
    End Sub



    Private Function loadInvStat99() As Boolean
        Try
            ' The file sits in the local user program-data folder under the page name plus
            ' "_index99.txt". The combo is cleared and refilled, one item per line, only when that
            ' file exists.
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\" & Me.Name & "_index99.txt") Then
                cmbSearchIndex.Items.Clear()
                Dim srReader As New StreamReader(filepaths.LocalUserProgramData() & "\" & Me.Name & "_index99.txt", True)
                While srReader.Peek <> -1
                    cmbSearchIndex.Items.Add(srReader.ReadLine)
                End While
                srReader.Close()
            End If
        Catch ex As Exception
            ' A read failure is logged and reported as False. Any items added before the failure
            ' stay in the combo.
            ErrorLog.WriteMsg(UnableToReadSavedIndexFile(Me.Title), ex, False)
            Return False
        End Try
        Return True
    End Function


    Private Function loadValueRanges() As Boolean


        Try
            ' The lookup lists are built only on the first successful call. The binding below runs
            ' on every call for an existing item.
            If m_AttributesLoaded = False Then
                Me.Cursor = Cursors.Wait


                ' The category source is assigned only while the combo has no items, so an already
                ' populated list is left alone.
                If cmbCategory.Items.Count = 0 Then
                    cmbCategory.SelectedValuePath = "CategoryID"
                    cmbCategory.DisplayMemberPath = "Display"
                    cmbCategory.ItemsSource = AttributeCache.ItemCategoryAsIndentedTreeStructure().DefaultView
                End If


                cmbMaterial.SelectedValuePath = "MaterialID"
                cmbMaterial.DisplayMemberPath = "Material"
                cmbMaterial.ItemsSource = Functions1.ItemMaterial().DefaultView

                cmbBom.SelectedValuePath = "LevelsID"
                cmbBom.DisplayMemberPath = "Levels"
                cmbBom.ItemsSource = Functions1.InventoryBOMCodes().DefaultView

                cmbUnitDesc.SelectedValuePath = "uomID"
                cmbUnitDesc.ItemsSource = Functions1.ItemUOM_SKU().DefaultView

                cmbColour.SelectedValuePath = "CodeID"

                Dim tempItemColourCodes As New DataTable
                ' Copy gives a separate table, so the "Not specified" row is added to the copy and
                ' not to the table that Functions1 returned.
                tempItemColourCodes = Functions1.ItemColorCodes().Copy

                Dim newColourRow As DataRow = tempItemColourCodes.NewRow
                ' The placeholder uses CodeID -1 and sits at index 0, which setDefaultZeros and
                ' registry indexes of 0 then select.
                newColourRow.Item("CodeID") = -1
                newColourRow.Item("Code") = "#FFFFFF"
                newColourRow.Item("CodeName") = "Not specified"
                tempItemColourCodes.Rows.InsertAt(newColourRow, 0)

                cmbColour.ItemsSource = tempItemColourCodes.DefaultView
                cmbSize.SelectedValuePath = "CodeID"

                Dim tempItemSizeCodes As New DataTable
                tempItemSizeCodes = Functions1.ItemSizeCodes().Copy

                Dim newRow2 As DataRow = tempItemSizeCodes.NewRow
                newRow2.Item("CodeID") = -1
                newRow2.Item("Code") = ""
                newRow2.Item("CodeName") = "Not specified"
                tempItemSizeCodes.Rows.InsertAt(newRow2, 0)


                cmbSize.ItemsSource = tempItemSizeCodes.DefaultView

                cmbBrand.SelectedValuePath = "CodeID"
                Dim tempBrand As New DataTable
                tempBrand = Functions1.ItemBrandCodes().Copy

                Dim newRow1 As DataRow = tempBrand.NewRow
                ' The brand placeholder sets only CodeID and CodeName because the brand list
                ' displays CodeName.
                newRow1.Item("CodeID") = -1
                newRow1.Item("CodeName") = "Not specified"
                tempBrand.Rows.InsertAt(newRow1, 0)

                cmbBrand.DisplayMemberPath = "CodeName"
                cmbBrand.ItemsSource = tempBrand.DefaultView


            End If

            If m_itemno <> "newrecordmode" Then
                setDetailsBinding1()
            End If

            Me.Cursor = Cursors.Arrow
            m_AttributesLoaded = True

            ' AcceptChanges marks every row Unchanged, so values set while binding are not
            ' reported as unsaved by HasUpdatedRow.
            dsIndex.AcceptChanges()
            dsIndex.AcceptChanges()
        Catch ex As Exception
            ' The cursor is reset on failure and m_AttributesLoaded stays False, so a later call
            ' tries the whole load again.
            Me.Cursor = Cursors.Arrow
            ErrorLog.WriteMsg(UnableToLoad(Me.Title, "Attributes"), ex, False)
            Return False
        End Try

        Return True

    End Function

    Private Sub loadKeys1()

        ' Reads the same page subkey as statBarSettings. Each missing value gives index 0, or
        ' unchecked for the build/buy box.
        Dim rk5 As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Me.Name, True)
        If Not rk5 Is Nothing Then

            cmbCategory.SelectedIndex = Convert.ToInt32(rk5.GetValue("category", 0))
            cmbMaterial.SelectedIndex = Convert.ToInt32(rk5.GetValue("material", 0))
            cmbBom.SelectedIndex = Convert.ToInt32(rk5.GetValue("bom", 0))
            cmbUnitDesc.SelectedIndex = Convert.ToInt32(rk5.GetValue("uom", 0))
            cmbSize.SelectedIndex = Convert.ToInt32(rk5.GetValue("sz", 0))
            cmbColour.SelectedIndex = Convert.ToInt32(rk5.GetValue("clr", 0))
            cmbBrand.SelectedIndex = Convert.ToInt32(rk5.GetValue("brd", 0))
            chkBuildBuy.IsChecked = Convert.ToBoolean(rk5.GetValue("buy", 0))
            rk5.Close()
        End If

    End Sub

    Private Sub setDefaultZeros()

        ' The integer 0 is converted to the text "0" by implicit conversion. The size and brand
        ' combos go to index 0.
        txtEAN.Text = 0
        txtReOrderLevel.Text = 0
        txtReOrderQty.Text = 0
        txtWeight.Text = 0
        txtGrossWeight.Text = 0
        txtLength.Text = 0
        txtWidth.Text = 0
        txtWeight.Text = 0
        txtHeight.Text = 0
        txtDesc2.Text = ""
        cmbSize.SelectedIndex = 0
        cmbBrand.SelectedIndex = 0


    End Sub

#End Region


End Class
