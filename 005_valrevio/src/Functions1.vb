' Collects shared client helpers of three kinds: thin wrappers over service calls, lookup tables
' taken from local XML files or AttributeCache, and a few fixed lists and calculations. Each
' service wrapper creates a channel from one of the ChannelFactory objects and adds
' My.Settings.UserID and m_UserS to its arguments. It closes the channel once the reply is in
' hand. TemplateNo logs failures and returns 0, and PreviousBalance aborts the channel and
' rethrows. The other wrappers let any exception pass to the caller. The lookup helpers pick
' tables by position, so their indexes must follow the table order of the DataSets they read.
Option Compare Text
Imports Wpf = System.Windows
Imports System.Data.SqlClient
Public Class Functions1

  Public Shared Function TemplateNo(TypeID As Integer) As Integer
    Dim sh As gartara.ICompany = Nothing
    Try
      Dim no As Integer

      sh = ChannelFactoryC.CreateChannel
      no = sh.TransactionsTemplateID(TypeID, My.Settings.UserID, m_UserS)

      ' Close is inside the Try, so a failure while closing is also logged, aborts the channel and
      ' ends in the final Return 0; 0 therefore stands for any failure as well.
      DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
      Return no
    Catch ex As Exception
      Dim msg As String = " Unable to get template no"
      ErrorLog.WriteMsg(msg, ex, False)
      ' sh is still Nothing if CreateChannel itself threw, hence the check before Abort.
      If sh IsNot Nothing Then DirectCast(sh, System.ServiceModel.ICommunicationObject).Abort()
    End Try
    Return 0
  End Function

  Public Shared Function PreviousBalance(ByVal ledger As String, ByVal fromDate As Date, ByVal AccountID As Integer) As Decimal
    Dim sh As gartara.IAccounts = ChannelFactoryA.CreateChannel
    Try
      ' The result is set through the function name. If the call fails, the Catch aborts the
      ' faulted channel and Throw passes the original exception on with its stack intact.
      PreviousBalance = sh.loadPreviousBalance(ledger, fromDate, AccountID, My.Settings.UserID, m_UserS)
      DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
    Catch
      DirectCast(sh, System.ServiceModel.ICommunicationObject).Abort()
      Throw
    End Try
  End Function
  Public Shared Function AccountBalance(ByVal ledger As Integer, indexKey As String, Optional ByVal AlternateUserName As String = "") As DataTable
    Dim sh As gartara.ICompany = ChannelFactoryC.CreateChannel
    AccountBalance = sh.getBalanceOnly(indexKey, ledger, AlternateUserName, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function AccountBalanceGL(ByVal AccountID As Integer) As DataTable
    Dim sh As gartara.IAccounts = ChannelFactoryA.CreateChannel
    AccountBalanceGL = sh.glAccountBalance(AccountID, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function


  Public Shared Function DocumentsSentLog(ByVal gl As gartara.serviceDataContracts.glData, SourceID As Integer, Ledger As Integer, AccountID As Integer) As DataTable
    Dim sh As gartara.ICompany = ChannelFactoryC.CreateChannel
    DocumentsSentLog = sh.documentsLoad(gl, SourceID, Ledger, AccountID, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function CustomerIndexFind(rptType As String, Column As Integer, FindString As String, RestrictedSearch As Boolean, ListActiveAccounts As Boolean) As DataTable
    Dim shs As gartara.ISales = ChannelFactoryS.CreateChannel
    CustomerIndexFind = shs.CustomerFind(rptType, Column, FindString, RestrictedSearch, ListActiveAccounts, My.Settings.UserID, m_UserS)
    DirectCast(shs, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function ProductionItemsInStock(WorkOrderID As Integer, LinesFilter As Integer, Refresh As Boolean) As DataTable
    Dim sh As gartara.IOperations = ChannelFactoryOp.CreateChannel
    ProductionItemsInStock = sh.currentBackOrdersReservedLocation(WorkOrderID, LinesFilter, Refresh, My.Settings.UserID, m_UserS).Tables(0)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function WOCurrentHeader(WorkOrderID As Integer) As DataTable
    Dim shs As gartara.ISales = ChannelFactoryS.CreateChannel
    WOCurrentHeader = shs.loadWOLineCurrentHeader(WorkOrderID, My.Settings.UserID, m_UserS)
    DirectCast(shs, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function SupplierIndexFind(ByVal rptType As String, ByVal Column As Integer, ByVal searchString As String, ByVal RestrictedSearch As Boolean, ByVal ListActiveAccounts As Boolean) As DataTable
    Dim shs As gartara.IOperations = ChannelFactoryOp.CreateChannel
    SupplierIndexFind = shs.SupplierFind(rptType, Column, searchString, RestrictedSearch, ListActiveAccounts, My.Settings.UserID, m_UserS)
    DirectCast(shs, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function EANHeader(ByVal EAN As Long) As DataTable
    Dim sh As gartara.IOperations = ChannelFactoryOp.CreateChannel
    EANHeader = sh.EANHeader(EAN, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function SupplierUserNameVerify(ByVal UserName As String) As DataTable
    Dim sh As gartara.IOperations = ChannelFactoryOp.CreateChannel
    SupplierUserNameVerify = sh.SupplierUserNameVerify(UserName, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function CustomerUserNameVerify(ByVal UserName As String) As DataTable
    Dim sh As gartara.ISales = ChannelFactoryS.CreateChannel
    CustomerUserNameVerify = sh.CustomerUserNameVerify(UserName, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function LotNoVerify(ByVal LotNo As String, ByVal AlternateLotID As Integer) As DataTable
    Dim sh As gartara.IOperations = ChannelFactoryOp.CreateChannel
    ' The literal header_validate goes to the service with AlternateLotID and LotNo, and only the
    ' first table of the reply is returned.
    LotNoVerify = sh.LotRecord(AlternateLotID, LotNo, "header_validate", My.Settings.UserID, m_UserS).Tables(0)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function SalesContractNoVerify(ByVal AccountID As Integer, ByVal ContractNo As String) As DataTable
    Dim sh As gartara.ISales = ChannelFactoryS.CreateChannel
    SalesContractNoVerify = sh.ContractHdrVerify(AccountID, ContractNo, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function ItemHeader(ByVal ItemNo As String, ByVal Basic As Boolean) As DataTable
    Dim sh As gartara.IOperations = ChannelFactoryOp.CreateChannel
    ItemHeader = sh.ItemHeader(ItemNo, Basic, My.Settings.UserID, m_UserS)
    DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
  End Function

  Public Shared Function ItemSearch(ByVal findString As String) As DataTable
    ' This first lookup runs outside the Try, so its errors reach the caller. Exactly one row is
    ' taken as the match. Zero or several rows open the search dialog seeded with the same text.
    Dim dt As DataTable = ItemHeader(findString, False)
    Try
      If dt.Rows.Count = 1 Then Return dt
      Dim dlg As New inv_find_item_dlg(findString)
      ' Centres the dialog on the primary screen: with a screen 1080 high and a dialog 400 high,
      ' Top is (1080 - 400) / 2 = 340.
      dlg.Top = (Wpf.SystemParameters.PrimaryScreenHeight - dlg.Height) / 2
      dlg.Left = (Wpf.SystemParameters.PrimaryScreenWidth - dlg.Width) / 2
      ' ShowDialog returns a nullable Boolean, and only an explicit True reloads. Cancel or close
      ' returns the first lookup's table unchanged.
      If dlg.ShowDialog = True Then
        Dim iNo As String = dlg.lv1.SelectedValue
        ' A missing selection becomes an empty string, so ItemHeader never receives Nothing.
        If iNo Is Nothing Then iNo = ""
        dt = ItemHeader(iNo, False).Copy
      End If

    Catch ex As Exception
      Dim msg As String = "Inventory Search , Error  - unable to find item "
      ErrorLog.WriteMsg(msg, ex, False)
    End Try

    Return dt
  End Function

  ''' <summary>
  ''' AcceptChanges marks the added rows Unchanged, so GetChanges or a data adapter does not report
  ''' them as pending inserts.
  ''' </summary>
  Public Shared Function WarehousePlantTypes() As DataTable
    Dim dt As New DataTable
    dt.Columns.Add("PlantType", GetType(String))
    dt.Columns.Add("PlantTypeID", GetType(Integer))
    dt.Rows.Add("Warehouse", 1)
    dt.Rows.Add("Plant", 2)
    dt.AcceptChanges()
    Return dt
  End Function

  Public Shared Function ExternalWarehousePlantType() As DataTable
    Dim dt As New DataTable
    dt.Columns.Add("PlantType", GetType(String))
    dt.Columns.Add("PlantTypeID", GetType(Integer))
    dt.Rows.Add("External", 3)
    dt.AcceptChanges()
    Return dt
  End Function

  Public Shared Function StatusCodesActiveInActive() As DataTable
    Dim dt As New DataTable
    dt.Columns.Add("Status", GetType(String))
    dt.Columns.Add("StatusID", GetType(Integer))
    dt.Rows.Add("Active", 22)
    dt.Rows.Add("InActive", 23)
    dt.AcceptChanges()
    Return dt
  End Function

  ''' <summary>
  ''' Only the first row of the third OeAttributes table is read; VoucherTypes returns that same
  ''' table. An empty table sets both ByRef outputs to zero.
  ''' </summary>
  Public Shared Sub SalesSpecialDiscount(ByRef percentage As Decimal, ByRef recordID As Integer)
    Dim dt As DataTable = AttributeCache.OeAttributes.Tables(2)
    If dt.Rows.Count > 0 Then
      percentage = dt.Rows(0)("Percentage")
      recordID = dt.Rows(0)("RecordID")
    Else
      percentage = 0D
      recordID = 0
    End If
  End Sub

  Public Shared Function SalesOrderTypes() As DataTable
    Return AttributeCache.OeAttributes.Tables(0)
  End Function

  Public Shared Function ShipMethods() As DataTable
    Return AttributeCache.OeAttributes.Tables(1)
  End Function

  Public Shared Function VoucherTypes() As DataTable
    Return AttributeCache.OeAttributes.Tables(2)
  End Function


  ''' <summary>
  ''' Each of these goes through getItemAttributesEditable, which builds a new DataSet and rereads
  ''' the XML file when it exists. If that read failed and left the DataSet empty, Tables(n) throws
  ''' rather than returning Nothing.
  ''' </summary>
  Public Shared Function ItemMaterial() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(0)
  End Function

  Public Shared Function ProductionCostCode() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(1)
  End Function

  Public Shared Function ProductionRejectsCode() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(2)
  End Function

  Public Shared Function ItemUOM() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(3)
  End Function

  Public Shared Function AddressTypes() As DataTable
    Return getAppLabels.Tables(1)
  End Function

  Public Shared Function AlternateStockLocations() As DataTable
    Return getAppLabels.Tables(4)
  End Function

  ''' <summary>
  ''' This is a linear search by CodeID, so the first matching row wins. With no match it returns
  ''' the pelrirex.Strings1.AddressNotfound text.
  ''' </summary>
  Public Shared Function AlternateAddresses(ByVal AddressID As Integer) As String
    Dim dt As DataTable = getAppLabels.Tables(4)
    For i As Integer = 0 To dt.Rows.Count - 1
      If AddressID = dt.Rows(i)("CodeID") Then
        Return dt.Rows(i)("Label").ToString
      End If
    Next
    Return pelrirex.Strings1.AddressNotfound
  End Function


  Public Shared Function ShipMethodsPlusNonStandard() As DataTable
    ' Copy makes a separate table, so the rows appended below are not added to the table
    ' ShipMethods returns.
    Dim dt As DataTable = Functions1.ShipMethods.Copy
    Dim dtx As DataTable = getAppLabels.Tables(4)
    ' Each row of the labels table that AlternateStockLocations returns becomes a ship method row.
    ' Its CodeID becomes the ShipMethodID and its Label the ShipMethod, with a blank ShipCode and
    ' zero StdCharge and LeadTime.
    For Each dr1 As DataRow In dtx.Rows
      Dim dr As DataRow
      dr = dt.NewRow
      dr("ShipMethodID") = dr1("CodeID")
      dr("ShipCode") = ""
      dr("ShipMethod") = dr1("Label")
      dr("StdCharge") = 0
      dr("LeadTime") = 0
      dt.Rows.Add(dr)
    Next
    dt.AcceptChanges()
    Return dt
  End Function


  Public Shared Function ItemUOM_SKU() As DataTable
    Dim dt As New DataTable
    ' Unlike ItemUOM, this reads AttributeCache.getItemAttributesEditableDB directly and skips the
    ' local XML file.
    Dim dtx As DataTable = AttributeCache.getItemAttributesEditableDB.Tables(3)
    ' Clone copies only the columns. ImportRow then adds only the units whose TypeID is 1, keeping
    ' their values and row state.
    dt = dtx.Clone
    For Each dr As DataRow In dtx.Rows
      If dr("TypeID") = 1 Then
        dt.ImportRow(dr)
      End If
    Next
    Return dt
  End Function

  Public Shared Function ItemColorCodes() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(4)
  End Function

  Public Shared Function ItemSizeCodes() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(5)
  End Function

  Public Shared Function ItemBrandCodes() As DataTable
    Return Functions1.getItemAttributesEditable.Tables(6)
  End Function

  Public Shared Function InventoryLocationCodesINV() As DataTable
    Dim dt As DataTable
    dt = Functions1.getItemAttributesNonEditable.Tables(1)
    ' The last location row is deleted, and AcceptChanges then removes it for good. The table must
    ' hold at least one row, because on an empty table Rows(-1) throws.
    dt.Rows(dt.Rows.Count - 1).Delete()
    dt.AcceptChanges()
    Return dt
  End Function

  Public Shared Function InventoryLocationCodesALL() As DataTable
    Return Functions1.getItemAttributesNonEditable.Tables(1)
  End Function

  Public Shared Function InventoryLocationCodesExternal() As DataTable
    ' CopyToDataTable throws when no row has LocationTypeID 4; it does not return an empty table.
    Return Functions1.getItemAttributesNonEditable.Tables(1).Select("LocationTypeID=4").CopyToDataTable
  End Function

  Public Shared Function SalePriceTypes() As DataTable
    Return Functions1.getItemAttributesNonEditable.Tables(2)
  End Function

  Public Shared Function InventoryTransactionCodes() As DataTable
    Return Functions1.getItemAttributesNonEditable.Tables(3)
  End Function

  Public Shared Function InventoryBOMCodes() As DataTable
    Return Functions1.getItemAttributesNonEditable.Tables(4)
  End Function


  Public Shared Function StatusTable() As DataTable
    Return getAppLabels.Tables(0)
  End Function

  Public Shared Function EntityHeader(ByVal Ledger As String) As String
    ' Option Compare Text makes this comparison ignore case, so pl also gives the supplier header.
    ' Any ledger other than PL or SL gives an empty string.
    If Ledger = "PL" Then
      Return pelrirex.Strings1.EntityHeaderSupplier
    ElseIf Ledger = "SL" Then
      Return pelrirex.Strings1.EntityHeaderCustomer
    End If
    Return ""
  End Function

  Public Shared Function StockValCodes() As DataTable
    Return getAppLabels.Tables(2)
  End Function

  Public Shared Function ImageViewLabels() As DataTable
    Return getAppLabels.Tables(3)
  End Function

  Public Shared Function getItemAttributesEditable(Optional CountAssociations As Boolean = False) As DataSet
    Dim cExt As String = ""
    ' The flag selects the file inv_attributes_editablec.xml in place of
    ' inv_attributes_editable.xml, and the same flag goes to the cache fallback.
    If CountAssociations = True Then cExt = "c"
    Dim dts As New DataSet

    Try
      ' The local file is preferred, and AttributeCache is used only when the file does not exist.
      ' An error in either path is caught and logged, and the returned DataSet may then be empty
      ' or only partly filled.
      If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\inv_attributes_editable" & cExt & ".xml") Then
        dts.ReadXml(filepaths.LocalUserProgramData & "\inv_attributes_editable" & cExt & ".xml")
      Else
        Return AttributeCache.getItemAttributesEditableDB(CountAssociations)
      End If
    Catch ex As Exception
      ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadSavedIndexFile("Inventory Editable"), ex, False)
    End Try
    Return dts
  End Function

  Public Shared Function getItemAttributesNonEditable() As DataSet
    Dim dts As New DataSet
    Try
      If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\inv_attributes_noneditable.xml") Then
        dts.ReadXml(filepaths.LocalUserProgramData & "\inv_attributes_noneditable.xml")
      Else
        Return AttributeCache.getItemAttributesNonEditableDB()
      End If
    Catch ex As Exception
      ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadSavedIndexFile("Inventory Non Editable"), ex, False)
    End Try
    Return dts
  End Function

  Public Shared Function getAppLabels() As DataSet
    Dim dts As New DataSet

    Try
      If My.Computer.FileSystem.FileExists(filepaths.LocalUserProgramData & "\app_labels.xml") Then
        dts.ReadXml(filepaths.LocalUserProgramData & "\app_labels.xml")
        ' A file that exists but yields no tables also falls back to
        ' AttributeCache.getAppLabelsDB; the two item attribute readers make no such check.
        If dts.Tables.Count = 0 Then Return AttributeCache.getAppLabelsDB()
      Else
        Return AttributeCache.getAppLabelsDB()
      End If

    Catch ex As Exception
      ' After a read error nothing falls back, so the empty DataSet returned makes the Tables(n)
      ' callers above throw.
      ErrorLog.WriteMsg(pelrirex.StringsE.UnableToReadSavedIndexFile("App Labels"), ex, False)
    End Try
    Return dts
  End Function
  ''' <summary>
  ''' Builds a date from the month and day of My.Settings.FiscalYrEnd. The year is this year, or
  ''' last year when that month is later than the current one. With an end of 31 March: in June, 3
  ''' &gt; 6 is false, giving 31 March this year; in February, 3 &gt; 2 is true, giving 31 March
  ''' last year. In the same month the year is this year. A 29 February setting makes the DateTime
  ''' constructor throw when the chosen year is not a leap year.
  ''' </summary>
  Public Shared Function getFiscalYrstart() As DateTime
    Dim dt As DateTime
    Dim year As Integer
    dt = My.Settings.FiscalYrEnd
    If dt.Month > Now.Month Then
      year = Now.AddYears(-1).Year
    Else
      year = Now.Year
    End If
    Dim newDt As New DateTime(year, dt.Month, dt.Day)
    Return newDt
  End Function

  ''' <summary>
  ''' Decimal Mod keeps fractions, so 7.5 Mod 2.5 is 0 and gives True, while 7 Mod 2 is 1 and gives
  ''' False. A zero divisor throws DivideByZeroException.
  ''' </summary>
  Public Shared Function isDivisible(x As Decimal, d As Decimal) As Boolean
    Return (x Mod d = 0)
  End Function

End Class
