Option Compare Text
Imports System.Text
Imports gartara
Imports gartara.ReportEnums
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DataLayerStore
Imports pelrirex
Imports System.ServiceModel
Imports System.ServiceModel.Channels
''' <summary>
''' for some reason the COMPANY function is removing values from tables after they have been read from cache
''' so always going directly to DB
''' I have not found a fix for this therefore this slows down ...
''' </summary>
''' <remarks></remarks>
Public Class Addresses
    ''' <summary>
    ''' Finds the row of the given address type, returns it through index (-1 when none) and formats
    ''' it, so callers get both the text and the row it came from.
    ''' </summary>
    Public Shared Function ReadType(ByRef dt As DataTable, AccountName As String, Truncate As Boolean, ByRef index As Integer, typeID As AddressTypes) As String
        index = getIndex(dt, typeID)
        Return AddressString(dt, AccountName, index, Truncate)
    End Function
    ''' <summary>
    ''' Same lookup as the function overload, but writes the text into the box and marks the box as
    ''' found or not found.
    ''' </summary>
    Public Shared Sub ReadType(ByRef txt As TextBox, ByRef dt As DataTable, AccountName As String, Truncate As Boolean, ByRef index As Integer, typeID As AddressTypes)
        index = getIndex(dt, typeID)
        TextBoxSettings(txt, AddressString(dt, AccountName, index, Truncate), index)
    End Sub
    ''' <summary>
    ''' Matches only a row that has the requested type and also has IsDefault set, so a type with no
    ''' default row shows as not found even when other rows of that type exist.
    ''' </summary>
    Public Shared Sub ReadTypeDefault(ByRef txt As TextBox, ByRef dt As DataTable, AccountName As String, Truncate As Boolean, ByRef index As Integer, typeID As AddressTypes)
        index = getIndexDefault(dt, typeID)
        TextBoxSettings(txt, AddressString(dt, AccountName, index, Truncate), index)
    End Sub
    ''' <summary>
    ''' Uses an index the caller already holds, such as the one returned by ShippingSetup, with no
    ''' lookup.
    ''' </summary>
    Public Shared Sub ReadIndex(ByRef txt As TextBox, ByRef dt As DataTable, AccountName As String, Truncate As Boolean, index As Integer)
        TextBoxSettings(txt, AddressString(dt, AccountName, index, Truncate), index)
    End Sub
    ''' <summary>
    ''' Looks the row up by its AddressID rather than by type.
    ''' </summary>
    Public Shared Sub ReadAddressID(ByRef txt As TextBox, ByRef dt As DataTable, AccountName As String, Truncate As Boolean, ByRef index As Integer, AddressID As Integer)
        index = getIndex2(dt, AddressID)
        TextBoxSettings(txt, AddressString(dt, AccountName, index, Truncate), index)
    End Sub
    ''' <summary>
    ''' The loop never exits early, so when several rows share the type the last one wins; an empty
    ''' table gives -1.
    ''' </summary>
    Shared Function getIndex(ByRef dt As DataTable, typeID As AddressTypes) As Integer
        Dim index As Integer = -1
        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i).Item("TypeID") = typeID Then
                index = i
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' Uses a non-short-circuit And, so IsDefault is read for every row and must be convertible to
    ''' Boolean even when the type does not match; the last matching default row wins.
    ''' </summary>
    Shared Function getIndexDefault(ByRef dt As DataTable, typeID As AddressTypes) As Integer
        Dim index As Integer = -1
        For i = 0 To dt.Rows.Count - 1
            If (dt.Rows(i).Item("TypeID") = typeID) And dt.Rows(i).Item("IsDefault") Then
                index = i
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' Returns the last row whose AddressID equals the argument, or -1.
    ''' </summary>
    Shared Function getIndex2(ByRef dt As DataTable, AddressID As Integer) As Integer
        Dim index As Integer = -1
        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i).Item("AddressID") = AddressID Then
                index = i
            End If
        Next
        Return index
    End Function
    ''' <summary>
    ''' A yellow background with the not-found tooltip flags index -1; the text is always replaced,
    ''' so a missing address still shows the account name and the not-found message.
    ''' </summary>
    Private Shared Sub TextBoxSettings(ByRef txt As TextBox, Address As String, i As Integer)
        If i = -1 Then
            txt.Background = Brushes.Yellow
            txt.ToolTip = Strings1.AddressNotfound
        Else
            txt.Background = Brushes.White
            txt.ToolTip = Strings1.AddressFound
        End If
        txt.Text = Address
    End Sub
    ''' <summary>
    ''' Also sets the shared AddressLinesInString to the number of lines appended, which other code
    ''' can read after this call; it is reset to zero first, so it always reflects the last call.
    ''' </summary>
    Public Shared Function AddressString(ByRef dt As DataTable, AccountName As String, i As Integer, TruncateContactDetails As Boolean) As String
        Dim str As New StringBuilder
        Dim PostCode As String
        AddressLinesInString = 0
        ' Checked before the row count, so an empty table looked up through getIndex (which yields
        ' -1) ends here with two lines, not in the single-line branch below.
        If i < 0 Then
            AddressLinesInString = 2
            str.AppendLine(AccountName)
            str.AppendLine(Strings1.AddressNotfound)
            Return str.ToString
        End If
        ' Reached only when a caller passes a non-negative index with an empty table; it returns
        ' just the account name and counts one line.
        If dt.Rows.Count = 0 Then
            AddressLinesInString = 1
            Return AccountName
        End If

        If dt.Rows(i).Item("Contact").ToString.Length > 0 Then
            str.AppendLine(dt.Rows(i).Item("Contact").ToString)
            AddressLinesInString = AddressLinesInString + 1
        End If
        ' Types below 4 always show the account name; type 4 may show the row's own Name instead
        ' when UseName is set; types above 4 get no name line.
        If dt.Rows(i).Item("TypeID") < 4 Then
            If AccountName.Length > 0 Then
                str.AppendLine(AccountName)
                AddressLinesInString = AddressLinesInString + 1
            End If
        Else
            If dt.Rows(i).Item("TypeID") = 4 Then
                If CBool(dt.Rows(i).Item("UseName")) Then
                    str.AppendLine(dt.Rows(i).Item("Name"))
                    AddressLinesInString = AddressLinesInString + 1
                ElseIf AccountName.Length > 0 Then
                    str.AppendLine(AccountName)
                    AddressLinesInString = AddressLinesInString + 1
                End If
            End If
        End If
        If dt.Rows(i).Item("Street").ToString.Length > 0 Then
            str.AppendLine(dt.Rows(i).Item("Street").ToString)
            AddressLinesInString = AddressLinesInString + 1
        End If
        If dt.Rows(i).Item("Line2").ToString.Length > 0 Then
            str.AppendLine(dt.Rows(i).Item("Line2").ToString)
            AddressLinesInString = AddressLinesInString + 1
        End If
        ' The postcode line is always written, even when empty; Line3 goes in front of it with two
        ' spaces between.
        PostCode = dt.Rows(i).Item("PostCode")
        If dt.Rows(i).Item("Line3").ToString.Length > 0 Then
            PostCode = dt.Rows(i).Item("Line3") + "  " + dt.Rows(i).Item("PostCode")
        End If
        str.AppendLine(PostCode)
        AddressLinesInString = AddressLinesInString + 1
        If dt.Rows(i).Item("Country").ToString.Length > 0 Then
            str.AppendLine(dt.Rows(i).Item("Country").ToString)
            AddressLinesInString = AddressLinesInString + 1
        End If
        ' The blank separator line is always counted; for example, a row with TypeID 2, only
        ' Street and PostCode filled, and Truncate set gives the account name, street, postcode
        ' and the blank line, so the count is 4, though TrimEnd then drops that trailing blank
        ' from the text.
        str.AppendLine("")
        AddressLinesInString = AddressLinesInString + 1
        ' Phone and email lines are added only when not truncating, and email only when
        ' mireto.EMail.valid accepts it.
        If Not TruncateContactDetails Then
            If dt.Rows(i).Item("telNo").ToString.Length > 0 Then
                str.AppendLine("telno: " + dt.Rows(i).Item("telNo"))
                AddressLinesInString = AddressLinesInString + 1
            End If
            If mireto.EMail.valid(dt.Rows(i).Item("eMail")) Then
                str.AppendLine("email: " + dt.Rows(i).Item("eMail"))
                AddressLinesInString = AddressLinesInString + 1
            End If
        End If
        Return str.ToString.TrimEnd
    End Function
    ''' <summary>
    ''' Maps the four known types to English names and returns an empty string for any other value.
    ''' </summary>
    Public Shared Function Type(typeID As AddressTypes) As String
        If typeID = ReportEnums.AddressTypes.Accounts Then Return "Accounts"
        If typeID = ReportEnums.AddressTypes.Purchasing Then Return "Purchasing"
        If typeID = ReportEnums.AddressTypes.Sales Then Return "Sales"
        If typeID = ReportEnums.AddressTypes.Shipping Then Return "Shipping"
        Return ""
    End Function
    ''' <summary>
    ''' Opens a fresh channel for each call; it is closed only on success, and any failure,
    ''' including one from Close, aborts the channel and rethrows the original exception.
    ''' </summary>
    Public Shared Function loadAddressNoCacheDB(AddressID As Integer) As DataTable
        Dim _service1 As ICompany = ChannelFactoryC.CreateChannel
        Try
            loadAddressNoCacheDB = _service1.address_adrID(AddressID, My.Settings.UserID, m_UserS)
            CType(_service1, IChannel).Close()
        Catch
            CType(_service1, IChannel).Abort()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same channel handling as the other overload, but it loads the rows for a source and account
    ''' pair.
    ''' </summary>
    Public Shared Function loadAddressNoCacheDB(sourceID As Integer, AccountID As Integer) As DataTable
        Dim _service1 As ICompany = ChannelFactoryC.CreateChannel
        Try
            loadAddressNoCacheDB = _service1.address_load(sourceID, AccountID, My.Settings.UserID, m_UserS)
            CType(_service1, IChannel).Close()
        Catch
            CType(_service1, IChannel).Abort()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' A non-negative index copies email, phone and contact from that row whether or not the email
    ''' is valid; a negative index clears all three boxes.
    ''' </summary>
    Public Shared Sub readContact(ByRef txtEmail As TextBox, ByRef txtTelNo As TextBox, ByRef txtContact As TextBox, ByRef dt As DataTable, i As Integer)
        If i >= 0 Then
            If mireto.EMail.valid(dt.Rows(i).Item("eMail")) Then
                Dim mailUri = New Uri("mailto:" + dt.Rows(i).Item("eMail"))
                txtEmail.Text = dt.Rows(i).Item("eMail")
            Else
                txtEmail.Text = dt.Rows(i).Item("eMail")
            End If
            txtTelNo.Text = dt.Rows(i).Item("telNo")
            txtContact.Text = dt.Rows(i).Item("Contact")
        Else
            txtEmail.Text = ""
            txtTelNo.Text = ""
            txtContact.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' An empty input is returned as the same table instance; otherwise it returns a new table with
    ''' the same schema holding copies of just the shipping rows.
    ''' </summary>
    Public Shared Function ShippingTable(dtBase As DataTable) As DataTable
        If dtBase.Rows.Count = 0 Then
            Return dtBase
        End If
        Dim dt As New DataTable
        dt = dtBase.Clone
        For Each row As DataRow In dtBase.Rows
            If row("TypeID") = AddressTypes.Shipping Then
                dt.ImportRow(row)
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' The index returned points into the full table dt, not into the filtered shipping view; the
    ''' combo selects by AddressID value, so the two row orders need not agree.
    ''' </summary>
    Public Shared Function ShippingSetup(ByRef txt As TextBox, ByRef cmb As ComboBox, ByRef dt As DataTable, AccountName As String, truncate As Boolean) As Integer
        Dim index = getIndexDefault(dt, AddressTypes.Shipping)
        ' SelectedValuePath is set before ItemsSource so that SelectedValue is matched against the
        ' AddressID column.
        cmb.SelectedValuePath = "AddressID"
        cmb.ItemsSource = ShippingTable(dt).DefaultView
        If index >= 0 Then
            cmb.SelectedValue = dt.Rows(index).Item("AddressID")
        Else
            cmb.SelectedIndex = -1
        End If
        Addresses.ReadIndex(txt, dt, AccountName, truncate, index) ' this sets the address
        Return index
    End Function
    ''' <summary>
    ''' Same as the other overload, but it selects a specific address by ID instead of the default
    ''' shipping row.
    ''' </summary>
    Public Shared Function ShippingSetup(ByRef txt As TextBox, ByRef cmb As ComboBox, ByRef dt As DataTable, AccountName As String, truncate As Boolean, AddressID As Integer) As Integer
        Dim index = getIndex2(dt, AddressID)
        cmb.SelectedValuePath = "AddressID"
        cmb.ItemsSource = ShippingTable(dt).DefaultView
        If index >= 0 Then
            cmb.SelectedValue = dt.Rows(index).Item("AddressID")
        Else
            cmb.SelectedIndex = -1
        End If
        Addresses.ReadIndex(txt, dt, AccountName, truncate, index) ' this sets the address
        Return index
    End Function
    ''' <summary>
    ''' Produces text such as the account name, then "Shipping", then the not-found message,
    ''' separated by single spaces.
    ''' </summary>
    Public Shared Function ToAddressNoFound(AccountName As String, typeID As AddressTypes) As String
        Return AccountName & " " & Type(typeID) & " " & Strings1.AddressNotfound
    End Function
    ''' <summary>
    ''' Uses this installation's own account name from settings, for the sender side of a document.
    ''' </summary>
    Public Shared Function FromAddressNoFound(typeID As AddressTypes) As String
        Return My.Settings.AccountName & " " & Type(typeID) & " " & Strings1.AddressNotfound
    End Function
    Public Shared Function FromAddressDefaultAddressNotFound(typeID As AddressTypes) As String
        Return My.Settings.AccountName & " " & Type(typeID) & " " & Strings1.AddressDefaultAddressNotfound
    End Function
End Class
