Option Compare Text
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class settings
    ''' <summary>
    '''  Set user settings into memory. These corespond to when the user logged onto the server
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetUserSettings(ByVal dt As DataTable)
        ' Only the first row is read. An empty table resets just these five values and does not
        ' call Save, so the other settings keep their earlier values.
        If dt.Rows.Count > 0 Then
            My.Settings.CurrencySymbol = dt.Rows(0).Item("CurrencySymbol").ToString
            My.Settings.AccountName = dt.Rows(0).Item("AccountName").ToString
            My.Settings.CurrencyID = Convert.ToInt32(dt.Rows(0).Item("CurrencyID"))
            My.Settings.AccountID = Convert.ToInt32(dt.Rows(0).Item("AccountID"))
            My.Settings.RegNo = dt.Rows(0).Item("RegistrationNo").ToString
            My.Settings.VatNo = dt.Rows(0).Item("VatNo").ToString
            My.Settings.FiscalYrEnd = Convert.ToDateTime(dt.Rows(0).Item("FiscalYear"))
            My.Settings.SalesInvoiceText = dt.Rows(0).Item("SalesInvoiceText").ToString
            My.Settings.SalesInvoiceText2 = dt.Rows(0).Item("SalesInvoiceText2").ToString
            My.Settings.PurchaseOrderText = dt.Rows(0).Item("PurchaseOrderText").ToString
            My.Settings.PurchaseOrderText2 = dt.Rows(0).Item("PurchaseOrderText2").ToString
            My.Settings.QuotationText1 = dt.Rows(0).Item("QuotationText1").ToString
            My.Settings.Website = dt.Rows(0).Item("Website").ToString
            My.Settings.CatalogImagePath = dt.Rows(0).Item("CatalogImagePath").ToString
            My.Settings.MassUnit = dt.Rows(0).Item("massUnit").ToString
            My.Settings.CatalogShippingText = dt.Rows(0).Item("CatalogShippingText").ToString
            My.Settings.InvoiceShip = Convert.ToBoolean(dt.Rows(0).Item("InvoiceShip"))
            My.Settings.InvoiceRec = Convert.ToBoolean(dt.Rows(0).Item("InvoiceRec"))
            My.Settings.BalBrackets = Convert.ToInt32(dt.Rows(0).Item("BalBrackets"))
            My.Settings.SMTPAlways = Convert.ToBoolean(dt.Rows(0).Item("SMTPAlways"))
            My.Settings.DimensionUnit = dt.Rows(0).Item("DimensionUnit").ToString
            My.Settings.defBarcode = dt.Rows(0).Item("defBarcode").ToString
            My.Settings.defBarWidth = Convert.ToDecimal(dt.Rows(0).Item("defBarWidth"))
            My.Settings.OrderPolicy = Convert.ToInt32(dt.Rows(0).Item("OrderPolicy"))
            My.Settings.RecordZeroTax = Convert.ToBoolean(dt.Rows(0).Item("RecordZeroTax"))
            My.Settings.ImageDatabase = Convert.ToBoolean(dt.Rows(0).Item("ImageDatabase"))
            'Set default values for resource file which can be called in various projects. Its best to do this early as they are needed in global resources
            pelrirex.settings.setMassUnit(dt.Rows(0).Item("massUnit").ToString)
            pelrirex.settings.setCurrencySymbol(dt.Rows(0).Item("CurrencySymbol").ToString)
            ' Settings are persisted only when a row was supplied.
            My.Settings.Save()
        Else
            My.Settings.CurrencySymbol = ""
            My.Settings.CurrencyID = 0
            My.Settings.AccountName = ""
            My.Settings.AccountID = 0
            My.Settings.FiscalYrEnd = Now

        End If
    End Sub
    ''' <summary>
    ''' Alter the background colour of the app
    ''' </summary>
    ''' <param name="hexColor"></param>
    ''' <remarks></remarks>
    Public Shared Sub BackGroundColour(ByVal hexColor As String)
        Dim brushConverter As New BrushConverter
        ' ConvertFrom throws on text it cannot parse, so an invalid colour is never applied or
        ' saved. The registry keeps the original casing.
        Dim brush As SolidColorBrush = brushConverter.ConvertFrom(hexColor.ToUpper)
        Application.Current.Resources("StandardBackGroundBrush") = brush
        saveBackGroundColorKey(hexColor)
    End Sub
    ''' <summary>
    ''' Background colour on program load
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub setBackGroundColorOnAppLoad()
        Dim hexValue As String = getbackGroundColor()
        If hexValue <> "" Then
            Dim brushConverter As New BrushConverter
            Dim OPbrush As SolidColorBrush = brushConverter.ConvertFrom(hexValue)
            Application.Current.Resources("StandardBackGroundBrush") = OPbrush
        End If
    End Sub
    Public Shared Sub setDisplayDateformat(format As String)
        pelrirex.settings.writeDisplayDateFormat(format)
    End Sub
    Public Shared Function getDisplayDateformat() As String
        Return pelrirex.settings.getDisplayDateFormat
    End Function
    ''' <summary>
    ''' Save Background colour to registry
    ''' </summary>
    ''' <param name="color"></param>
    ''' <remarks></remarks>
    Public Shared Sub saveBackGroundColorKey(ByVal color As String)
        Try
            ' The key is opened writable. If it is missing, Beltevex\settings is created under
            ' HKCU\Software.
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\settings", True)
            If key IsNot Nothing Then
                key.SetValue("bcolour", color)
                key.Close()
            Else
                Dim In1HK As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
                Dim In1hk1 As RegistryKey = In1HK.CreateSubKey("Beltevex")
                key = In1hk1.CreateSubKey("settings")
                key.SetValue("bcolour", color)
                key.Close()
                In1hk1.Close()
                In1HK.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Get Background colour from registry. Called on app launch (set App backgroound colour)
    ''' </summary>
    ''' <returns>hexColour</returns>
    ''' <remarks></remarks>
    Public Shared Function getbackGroundColor() As String
        ' This default is returned when either the key or the value is absent.
        Dim hexColour As String = "#FFE7BA"
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\settings", True)
        If key IsNot Nothing Then
            hexColour = key.GetValue("bcolour", "#FFE7BA")
            key.Close()
        End If
        Return hexColour
    End Function
    Public Shared Sub loadSearchIndexTable(ByRef dt As DataTable, cmb As ComboBox, name As String)
        Try
            ' The schema is reset to these three columns before loading, so the saved file must
            ' hold matching columns.
            dt.Clear()
            dt.Columns.Clear()
            dt.Columns.Add("LineNo", GetType(String))
            dt.Columns.Add("Account", GetType(String))
            dt.Columns.Add("KeyID", GetType(Integer))
            ' Each name has its own history file in the local program data folder.
            Dim filepath As String = IO.Path.Combine(filepaths.LocalUserProgramData, name & "_search.xml")
            cmb.SelectedValuePath = "KeyID"
            If My.Computer.FileSystem.FileExists(filepath) Then
                dt.ReadXml(filepath)
                cmb.ItemsSource = dt.DefaultView
            Else
                cmb.ItemsSource = dt.DefaultView
            End If
            ' No entry is preselected, whether or not a file was loaded.
            cmb.SelectedIndex = -1
        Catch ex As Exception
            Dim message As String = name & " , Error  - " & "Unable to read saved values "
            ErrorLog.WriteMsg(message, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Save the datatable of the list of customers
    ''' </summary>
    ''' <param name="dtSearchHistory"></param>
    ''' <remarks></remarks>
    Public Shared Sub saveSearchIndexTable(ByRef dtSearchHistory As DataTable, filepath As String)
        Try
            Dim dt As New DataTable
            dt = dtSearchHistory.Clone
            Dim cnt As Integer
            For Each row As DataRow In dtSearchHistory.Rows
                ' At most 24 rows are kept, in table order. Rows whose first column is null are
                ' skipped and do not count toward the limit.
                If cnt = 24 Then Exit For
                If Not IsDBNull(row(0)) Then
                    dt.ImportRow(row)
                    cnt += 1
                End If
            Next
            ' The schema is written so the column types are restored when the file is read back.
            dt.WriteXml(filepath, XmlWriteMode.WriteSchema)
        Catch ex As Exception
            Dim message As String = filepath & " , Error  - " & "Unable to save search values "
            ErrorLog.WriteMsg(message, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Used mainly for place an order. Display the address for processing
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IPHostAddress() As String
        ' An empty host name resolves this machine's own addresses.
        Dim hostAddress As System.Net.IPAddress() = System.Net.Dns.GetHostAddresses(String.Empty) 'the ip address is resolved
        For i As Integer = 0 To hostAddress.Length - 1
            ' The first IPv4 address in resolver order is returned, and IPv6 addresses are
            ' skipped.
            If hostAddress(i).AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                Return hostAddress(i).ToString.ToUpper
            End If
        Next
        ' Callers get this text instead of an address, so they must not parse the result blindly.
        Return "IP address not found"
    End Function
    ''' <summary>
    ''' One indent is added per level, then the depth number. Depth 2 gives ". . 2", with
    ''' doubleSpace ".  .  2", and with NoDepth ". . ". Depth 0 gives just "0".
    ''' </summary>
    Public Shared Function IndentedBOMStructure(depth As Integer, doubleSpace As Boolean, Optional NoDepth As Boolean = False) As String
        Dim indent As String = ". "
        If doubleSpace = True Then
            indent = ".  "
        End If
        Dim str As String = ""
        For i As Integer = 1 To depth
            str &= indent
        Next
        If NoDepth = False Then
            str &= depth.ToString
        End If
        Return str
    End Function

    ''' <summary>
    ''' The interval a page loads, into gl and back into fromDate and tillDate: the picker's day, or
    ''' its month when monthInterval is set (the charts' server side counts its week or six months
    ''' back from that). A picker dimmed by a From - To choice keeps fromDate to tillDate. allPeriods
    ''' opens the start, so the interval runs from the earliest date the server stores. tillDate runs
    ''' to 23:59:59.999. False, with nothing changed, when the picker holds no date.
    ''' </summary>
    Public Shared Function DateInterval(dp As DatePicker, ByRef gl As gartara.serviceDataContracts.glData, Optional monthInterval As Boolean = False,
                                        Optional ByRef fromDate As Date = Nothing, Optional ByRef tillDate As Date = Nothing, Optional allPeriods As Boolean = False) As Boolean
        If dp.Opacity < 1 Then
            fromDate = fromDate.Date
        ElseIf dp.SelectedDate.HasValue Then
            Dim d As Date = dp.SelectedDate.Value.Date
            fromDate = If(monthInterval, New Date(d.Year, d.Month, 1), d)
            tillDate = If(monthInterval, fromDate.AddMonths(1).AddDays(-1), d)
        Else
            Return False
        End If
        If allPeriods Then fromDate = System.Data.SqlTypes.SqlDateTime.MinValue.Value
        tillDate = tillDate.Date.AddDays(1).AddMilliseconds(-1)
        gl.fromDate = fromDate
        gl.tillDate = tillDate
        Return True
    End Function

    ''' <summary>
    ''' The same interval from the report pages' WinForms picker (FlatDateTimePicker): its day, or
    ''' its month when monthInterval is set. A picker disabled by a From - To choice keeps fromDate
    ''' to tillDate. tillDate runs to 23:59:59.999.
    ''' </summary>
    Public Shared Sub DateInterval(dp As System.Windows.Forms.DateTimePicker, monthInterval As Boolean, ByRef fromDate As Date, ByRef tillDate As Date)
        If dp.Enabled Then
            Dim d As Date = dp.Value.Date
            fromDate = If(monthInterval, New Date(d.Year, d.Month, 1), d)
            tillDate = If(monthInterval, fromDate.AddMonths(1).AddDays(-1), d)
        End If
        fromDate = fromDate.Date
        tillDate = tillDate.Date.AddDays(1).AddMilliseconds(-1)
    End Sub

    ''' <summary>
    ''' What a hub's summary operation returns for day d (index 0), and for the same day a year
    ''' before (index 1): the hubs' This Year and Previous Year columns. The operations count their
    ''' weeks, months and weekly trends back from that day. The channel is closed afterwards;
    ''' Nothing, with the error logged under the page's title, when a call fails or returns no table.
    ''' </summary>
    Public Shared Function YearOnYear(title As String, d As Date, channel As Object, load As Func(Of gartara.serviceDataContracts.glData, DataSet)) As DataSet()
        Try
            Dim years(1) As DataSet
            For y As Integer = 0 To 1
                Dim gl As New gartara.serviceDataContracts.glData
                gl.tillDate = d.Date.AddYears(-y).AddDays(1).AddMilliseconds(-1)
                gl.fromDate = gl.tillDate.Date
                years(y) = load(gl)
                If years(y).Tables.Count = 0 Then Return Nothing
            Next
            CType(channel, System.ServiceModel.ICommunicationObject).Close()
            Return years
        Catch ex As Exception
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad(title), ex, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>The signed-in user's role, as the permission checks read it.</summary>
    Public Shared ReadOnly Property RoleID As Integer
        Get
            Return My.Settings.RoleID
        End Get
    End Property

    ''' <summary>The company's name, the caption of the permission messages.</summary>
    Public Shared ReadOnly Property AccountName As String
        Get
            Return My.Settings.AccountName
        End Get
    End Property

End Class
