' Shows the program's user manual in an embedded web browser, reading the pages either from the
' folder beside the program or from the online site when Go Online is ticked. The constructor
' loads the saved page history into the combo box and then opens the page chosen by the caller's
' UserManual value. Every navigation, whether from buttons, the combo box or the constructor, goes
' through browserNavigate. browserNavigate resolves the address, puts a shortened form at the top
' of the combo list and clears the lf flag while it works. On unload, up to twelve history entries
' are written back to UserManualIndex.txt.
Option Compare Text

Imports System.IO
Imports System.Windows
Imports valrevio.ErrorLog

Partial Public Class ManualWindow

    ''' <summary>
    ''' Re-entry guard: browserNavigate sets it to 0 while it works and back to 1 when it finishes,
    ''' and the combo box handlers do nothing while it is 0, so changing the combo list cannot start
    ''' a second navigation.
    ''' </summary>
    Private lf As Integer
    ''' <summary>
    ''' Address the Home button opens; chkGoOnline_Click switches it between the local relative path
    ''' and the full online URL.
    ''' </summary>
    Private homeURI As String

    Public Sub New(mn As UserManual, pageTitle As String)
        InitializeComponent()
        ' Runs after InitializeComponent because it fills cmbAccountIDs, and before getURI so the
        ' first page visited lands on top of the saved history with its duplicates removed.
        loadOEStat99()
        getURI(mn)
        Title = "User Manual  " + pageTitle
    End Sub

#Region "Navigate to the required Manual page"

    Private Sub getURI(mn As UserManual)
        homeURI = "/manuals/paramo_pro/Manual.htm"

        ' A non-Nothing result is a file name in the shared common manual folder; Nothing falls
        ' back to the product's home page.
        Dim str As String = mapHelpFiles(mn)
        If str IsNot Nothing Then
            browserNavigate("/manuals/common/" & str)
        Else
            Title = "User Manual  "
            browserNavigate(homeURI)
        End If
    End Sub

    ''' <summary>
    ''' Maps each index page to its help file; HomePage and any unlisted value return Nothing, which
    ''' getURI treats as the home page.
    ''' </summary>
    Private Function mapHelpFiles(mn As UserManual) As String

        If mn = UserManual.HomePage Then
            Return Nothing

        ElseIf mn = UserManual.AccountsIndex Then
            Return "reference_accountsindex.htm"

        ElseIf mn = UserManual.BankIndex Then
            Return "accounts_bank_index.htm"

        ElseIf mn = UserManual.CompanyIndex Then
            Return "reference_companyindex.htm"

        ElseIf mn = UserManual.InventoryIndex Then
            Return "reference_inventoryindex.htm"

        ElseIf mn = UserManual.NewRecordsIndex Then
            Return "importing_records_index.htm"

        ElseIf mn = UserManual.PurchasingIndex Then
            Return "reference_purchasingindex.htm"

        ElseIf mn = UserManual.SalesIndex Then
            Return "reference_salesindex.htm"

        ElseIf mn = UserManual.TaxAdministrationIndex Then
            Return "reference_taxadministration_index.htm"

        Else
            Return Nothing
        End If

    End Function

#End Region

    Private Sub Page_Loaded(sender As Object, e As Windows.RoutedEventArgs)
        lf = 1
    End Sub

    Private Sub loadOEStat99()
        Try
            ' A missing history file just leaves the combo box empty; read errors are logged and
            ' do not stop the window opening.
            If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData() & "\UserManualIndex.txt") Then
                Dim sr As New StreamReader(filepaths.LocalUserProgramData() & "\UserManualIndex.txt", True)
                While sr.Peek <> -1
                    Me.cmbAccountIDs.Items.Add(sr.ReadLine())
                End While
                sr.Close()
            End If
        Catch ex As Exception
            Dim errString As String = Title + " , " + "Error  - Unable to read saved values "
            WriteMsg(errString, ex, False)
        End Try
    End Sub

    Private Sub browserNavigate(strURI As String)
        Try
            lf = 0

            ' Empty input and about:blank are ignored without navigating, so lf must be reset
            ' before each early exit.
            If String.IsNullOrEmpty(strURI) Then
                lf = 1
                Exit Sub
            End If

            If strURI.Equals(("about:") + ("blank")) Then
                lf = 1
                Exit Sub
            End If

            If strURI.StartsWith("www") Then
                strURI = "http://" + strURI
            End If

            If chkGoOnline.IsChecked = False Then

                ' Offline, a relative manual path such as
                ' "/manuals/common/accounts_bank_index.htm" is prefixed with the program folder,
                ' giving a rooted file path.
                If strURI.StartsWith("\manuals") Then
                    strURI = My.Application.Info.DirectoryPath + strURI
                End If

                If strURI.StartsWith("/manuals") Then
                    strURI = My.Application.Info.DirectoryPath + strURI
                End If
                ' The manual pages are installed beside the program; without them the status line
                ' says so (Go Online reads them from the site instead).
                If Path.IsPathRooted(strURI) AndAlso Not File.Exists(strURI) Then
                    txtStatus.Text = "The user manual is not installed: " & strURI & " not found. Tick Go Online to read it from " & My.Settings.homeURL
                    lf = 1
                    Exit Sub
                End If

            Else
                ' Online, anything that is not already an http or https address is appended to the
                ' configured homeURL.
                If Not strURI.StartsWith(("http:") + ("//")) AndAlso Not strURI.StartsWith(("https:") + ("//")) Then
                    strURI = My.Settings.homeURL + strURI
                End If
            End If


            ' A relative address that still is not rooted, such as a bare "page.htm" offline,
            ' throws UriFormatException here and shows the Invalid URI message.
            webBrowser.Navigate(New Uri(strURI, UriKind.Absolute))

            ' The history stores the short relative form, so the same page reached offline or
            ' through a file path matches one entry.
            strURI = getRelativeURI(strURI)

            'remove duplicate search strings if present before adding new one
            removeSearchValue(strURI)
            cmbAccountIDs.Items.Insert(0, strURI)

            lf = 1

        Catch ex As UriFormatException
            lf = 1
            MessageBox.Show("Invalid URI", Title, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            lf = 1
            Dim errString As String = Title + " , " + "Error  - Unable to navigate "
            WriteMsg(errString, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the string and then calls itself again until no copy is left, so the list holds each
    ''' page once; the result is always True.
    ''' </summary>
    Private Function removeSearchValue(searchStr As String) As Boolean
        If Me.cmbAccountIDs.Items.Contains(searchStr) Then
            Me.cmbAccountIDs.Items.Remove(searchStr)
            removeSearchValue(searchStr)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fires after each page finishes loading, including Back and Forward, and keeps the status
    ''' line, combo text and arrow buttons in step with the browser's history.
    ''' </summary>
    Private Sub webBrowser_Navigated(sender As Object, e As System.Windows.Navigation.NavigationEventArgs)
        Try
            Dim str As String = getRelativeURI(webBrowser.Source.ToString)
            txtStatus.Text = str
            cmbAccountIDs.Text = str
            btnIndexPrevious.IsEnabled = webBrowser.CanGoBack
            btnIndexNext.IsEnabled = webBrowser.CanGoForward
            lf = 1
        Catch ex As Exception
            Dim errString As String = Title + " , " + "Error  - navigation completion failed "
            WriteMsg(errString, ex, False)
        End Try
    End Sub

    Private Function getRelativeURI(str As String) As String

        If str.StartsWith("C") Or str.StartsWith("file") Then
            If str.Contains("common") Then
                If str.Contains("\") Then
                    str = str.Substring(str.LastIndexOfAny("\"))
                    str = str.Substring(str.LastIndexOfAny("\"))
                    str = "\manuals\common" + str
                ElseIf str.Contains("/") Then
                    str = str.Substring(str.LastIndexOfAny("/"))
                    str = str.Substring(str.LastIndexOfAny("/"))
                    str = "/manuals/common" + str
                End If


            Else
                If str.Contains("\") Then
                    str = str.Substring(str.LastIndexOfAny("\"))
                    str = str.Substring(str.LastIndexOfAny("\"))
                    str = "\manuals\paramo_pro" + str
                ElseIf str.Contains("/") Then
                    str = str.Substring(str.LastIndexOfAny("/"))
                    str = str.Substring(str.LastIndexOfAny("/"))
                    str = "/manuals/paramo_pro" + str
                End If

            End If
        End If

        Return str
    End Function

#Region "Navigation Buttons and Events"

    Private Sub btnIndexPrevious_Click(sender As Object, e As Windows.RoutedEventArgs)
        If webBrowser.CanGoBack = True Then
            webBrowser.GoBack()
        End If
    End Sub

    Private Sub btnIndexNext_Click(sender As Object, e As Windows.RoutedEventArgs)
        If webBrowser.CanGoForward = True Then
            webBrowser.GoForward()
        End If
    End Sub

    Private Sub cmbAccountIDs_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores the selection changes that browserNavigate causes itself when it removes and
        ' inserts history items.
        If lf = 0 Then Exit Sub

        If e.AddedItems.Count > 0 Then
            lf = 0
            Dim str As String = e.AddedItems(0).ToString
            browserNavigate(str)
            lf = 1
        End If

        e.Handled = True
    End Sub

    Private Sub cmbAccountIDs_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs)
        If lf = 0 Then Exit Sub

        ' Navigates to whatever the user typed into the combo box.
        If e.Key = Input.Key.Return Or e.Key = Input.Key.Enter Or e.Key = Input.Key.Return Then
            browserNavigate(cmbAccountIDs.Text)
            e.Handled = True
        End If
    End Sub

    Private Sub chkGoOnline_Click(sender As Object, e As Windows.RoutedEventArgs)
        If chkGoOnline.IsChecked = True Then
            ' Online home is the full site URL, so browserNavigate leaves it as is; the offline
            ' form is relative and gets the program folder prepended.
            homeURI = My.Settings.homeURL + "/manuals/paramo_pro" + "/Manual.htm"
        Else
            homeURI = "/manuals/paramo_pro/Manual.htm"
        End If

        browserNavigate(homeURI)
        e.Handled = True

    End Sub

    Private Sub btnGoIndex_Click(sender As Object, e As Windows.RoutedEventArgs)
        browserNavigate(cmbAccountIDs.Text)
    End Sub

    Private Sub btnHome_Click(sender As Object, e As Windows.RoutedEventArgs)
        browserNavigate(homeURI)
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Reloads the page named on the status line, which webBrowser_Navigated sets to the
        ' current page's relative address.
        browserNavigate(txtStatus.Text)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Page_UnLoaded(sender As Object, e As Windows.RoutedEventArgs)

        Dim i As Integer
        If Me.cmbAccountIDs.Items.Count >= 1 Then
            ' Overwrites the file rather than appending. Items are newest first because
            ' browserNavigate inserts at index 0.
            Dim sw As New StreamWriter(filepaths.LocalUserProgramData() & "\UserManualIndex.txt", False)
            For Each str As String In cmbAccountIDs.Items
                If str <> "" Then
                    sw.WriteLine(str)
                End If
                i = i + 1
                ' The counter also counts empty items that are skipped, so at most the first
                ' twelve list positions are considered.
                If i = 12 Then
                    Exit For
                End If
            Next
            sw.Close()
        End If
    End Sub

#End Region

End Class
