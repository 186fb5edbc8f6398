' Wraps single calls to remote company and sales services. Each method opens a fresh channel from
' a shared factory, sends one request with My.Settings.UserID and m_UserS appended, and closes the
' channel on success. On any failure the channel is aborted rather than closed, since closing a
' faulted WCF channel can itself throw, and the original exception is rethrown to the caller. No
' channel is kept between calls.
Imports gartara
Public class UpdateFunctions

    Public Shared Sub UpdateDocumentsLog(ByVal docName As String, ByVal filepath As String, ByVal sourceID As Integer, ByVal Ledger As Integer, ByVal AccountID As Integer)
        Dim cust As ICompany = ChannelFactoryC.CreateChannel
        Try
            ' Also passes the local machine name, so the service receives which computer produced
            ' the document.
            cust.documentSave(docName, filepath, sourceID, My.Computer.Name, Ledger, AccountID, My.Settings.UserID, m_UserS)
            cust.Close()
        Catch
            CType(cust, System.ServiceModel.ICommunicationObject).Abort()
            Throw
        End Try
    End Sub

    Public Shared Function newCustomerRecordRecordInsert(ByVal AccountName As String, ByVal PriceTypeID As Integer, ByVal CurrencyID As Integer, ByVal StatusID As Integer, ByVal RegionID As Integer, ByVal ShipMethodID As Integer, ByVal TaxLocationID As Integer, _
    ByVal CreditLimit As Decimal, ByVal TaxNo As String, ByVal DebitorsID As Integer, ByVal OtherSalesID As Integer, _
    ByVal OpeningBal As Decimal, ByVal webSite As String, ByVal UserName As String, ByVal PassWord As String) As Integer
        Dim m_RecordSelected As Integer
        Dim cust As gartara.ISales = globals3.ChannelFactoryS.CreateChannel
        Try
            ' The integer CustomerInsert yields is returned unchecked; if the service call fails,
            ' the exception reaches the caller and nothing is returned.
            m_RecordSelected = cust.CustomerInsert(AccountName, PriceTypeID, CurrencyID, StatusID, RegionID, ShipMethodID, TaxLocationID, CreditLimit, TaxNo, DebitorsID, OtherSalesID, OpeningBal, webSite, UserName, PassWord, My.Settings.UserID, m_UserS)
            cust.Close()
        Catch
            CType(cust, System.ServiceModel.ICommunicationObject).Abort()
            Throw
        End Try
        Return m_RecordSelected
    End Function

    Public Shared Function InsertNewLocationRecord(ByVal PlantID As Integer, ByVal ItemNo As String, ByVal Location As String, ByVal LocationTypeID As Integer, ByVal Quantity As Integer, ByVal UnitValue As Decimal) As Boolean
        ' The service takes rows as a DataTable, so a one-row table is built here. Description and
        ' Warehouse stay DBNull, and PlantID is stored under WarehouseID.
        Dim m_dtValues As DataTable = New DataTable("nodata")
        m_dtValues.Columns.Clear()
        m_dtValues.Columns.Add("ItemNumber", GetType(String))
        m_dtValues.Columns.Add("Description", GetType(String))
        m_dtValues.Columns.Add("Warehouse", GetType(String))
        m_dtValues.Columns.Add("Location", GetType(String))
        m_dtValues.Columns.Add("Quantity", GetType(Integer))
        m_dtValues.Columns.Add("UnitValue", GetType(Decimal))
        m_dtValues.Columns.Add("WarehouseID", GetType(Integer))
        m_dtValues.Columns.Add("LocationTypeID", GetType(Integer))

        Dim dr As DataRow
        dr = m_dtValues.NewRow
        dr("WarehouseID") = PlantID
        dr("ItemNumber") = ItemNo
        dr("Location") = Location
        dr("LocationTypeID") = LocationTypeID
        dr("Quantity") = Quantity
        dr("UnitValue") = UnitValue
        m_dtValues.Rows.InsertAt(dr, 0)

        ' AcceptChanges marks the inserted row Unchanged, so the table reaches the service without
        ' pending-insert row state.
        m_dtValues.AcceptChanges()
        Dim m_RecordInsert As Boolean
        Dim cust As ICompany = ChannelFactoryC.CreateChannel
        Try
            ' The empty string fills the service's second parameter, and the Boolean result is
            ' returned as the service gives it.
            m_RecordInsert = cust.ItemLocationsInsert(m_dtValues, "", My.Settings.UserID, m_UserS)
            cust.Close()
        Catch
            CType(cust, System.ServiceModel.ICommunicationObject).Abort()
            Throw
        End Try
        Return m_RecordInsert
    End Function
End Class
