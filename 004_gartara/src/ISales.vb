' Declares the WCF service contract for sales work: order acknowledgements and order lines,
' consignment issues, contact logs, quotations, discounts, vouchers, customer accounts and
' contracts, and the sales reports. Each member is one remote operation. Reads hand back DataTable
' or DataSet, and most writes hand back an Integer. Every operation takes UserID and a userS
' string as its last two arguments. The quotation operations use nested enums of Enum1 and Enum2
' directly as parameter types, which is why both classes are imported.
Imports System.ServiceModel
Imports gartara.Enum2
Imports gartara.Enum1

''' <summary>
''' WCF exposes only the members that carry OperationContract. None of them sets IsOneWay, so even
''' the Sub operations are request-reply and the caller waits for completion or a fault.
''' </summary>
<ServiceContractAttribute()>
Public Interface ISales

    ''' <summary>
    ''' Renaming, retyping or reordering a parameter of any operation here changes that operation's
    ''' messages, so clients built from the old contract must regenerate their proxies.
    ''' </summary>
    <OperationContract()>
    Function loadPrePaidTrnReport(ByVal gl As serviceDataContracts.glData, trnTypeID As Integer, NotPosted As Boolean, UserID As Integer, userS As String) As DataSet

    <OperationContract()>
    Function DeletePrepaidRecordBeforePosting(ByVal TransactionID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function oeGetPrices(ByVal AccountID As Integer, ByVal ItemNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function oeAckload(ByVal AccountID As Integer, ByVal rpttype As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function oeAckloadByLineNo(ByVal gl As serviceDataContracts.glData, ByVal rpttype As String, ByVal AccountID As Integer, ByVal AlternateLineNoSearch As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    ''' <summary>
    ''' AckDate travels as a String, while OrderLinesInsert takes datereq as a Date, so the two date
    ''' fields are not interchangeable on the wire.
    ''' </summary>
    <OperationContract()>
    Function oeAckUpdate(ByVal WorkOrderID As Integer, ByVal gl As serviceDataContracts.glData, ByVal OrderQty As Integer, ByVal CustOrderRef As String, ByVal UnitPrice As Decimal, ByVal ItemDiscount As Decimal, ByVal AckDate As String, ByVal ShipMethodID As Integer, ByVal StatusID As Integer, ByVal ContractNo As String, ByVal OrderTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function oeAckChgAccount(ByVal WorkOrderID As Integer, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function oeAckAdrUpdate(ByVal WorkOrderID As Integer, ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function oeAckDel(ByVal WorkOrderID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    ''' <summary>
    ''' The order lines and the dtPosPayments table go in one request together with the header
    ''' fields. WCF can serialize a DataTable only when its TableName is set, so callers must name
    ''' both tables before sending them.
    ''' </summary>
    <OperationContract()>
    Function OrderLinesInsert(ByVal dtOrderLines As DataTable, ByVal dtPosPayments As DataTable, ByVal AccountID As Integer, ByVal AddressID As Integer, ByVal ShipMethodID As Integer, ByVal CustomerOrderRef As String, ByVal SalesOrderRef As String, ByVal datereq As Date, ByVal orderPolicy As Integer, ByVal CurrencyID As Integer, ByVal ConversionRate As Decimal, ByVal spDiscountPercentage As Decimal, ByVal spDiscountID As Integer, ByVal vcrValue As Decimal, ByVal vcrID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function loadConsHistory(ByVal gl As serviceDataContracts.glData, ByVal AccountID As Integer, ByVal OrderTypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function consIssue(ByVal dt As DataTable, ByVal SalesOrderRef As String, ByVal CustomerRef As String, ByVal AccountID As Integer, ByVal tranTypeID As Integer, ByVal OrderTypeID As Integer, ByVal AddressID As Integer, ByVal WarehouseID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    ''' <summary>
    ''' TransactionID and the result are Long here, while the other record IDs in this contract are
    ''' Integer. updateAction is a String, not the UpdateAction enum of Enum2.
    ''' </summary>
    <OperationContract()>
    Function ContactLogUpdate(ByVal TransactionID As Long, ByVal AccountID As Integer, ByVal Description As String, ByVal Contact As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Long

    <OperationContract()>
    Function loadContactLog(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function loadSalesTrends(ByVal OptionalItemNo As String, ByVal gl As serviceDataContracts.glData, ByVal AccountID As Integer, ByVal isWeek As Boolean, ByVal rpt As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function loadWOLineCurrentHeader(WorkOrderID As Integer, UserID As Integer, UserS As String) As DataTable

    <OperationContract()>
    Function loadWOLineDetails(RecordID As Integer, AlternateRecordNo As String, UserID As Integer, UserS As String) As DataSet

    <OperationContract()>
    Function AutoPayUnpostedPrePayments(Reference As String, UserID As Integer, userS As String) As Integer

    '**********************************************************************************************************
    'QUOTATIONS SECTION
    <OperationContract()>
    Function QuotationAddToDoc(dt As DataTable, cat As CatalogDisplay, UserID As Integer, userS As String) As DataSet

    <OperationContract()>
    Function QuotationIDget(ByVal AccountID As Integer, ByVal SourceID As Integer, ByVal UserID As Integer, userS As String) As String

    ''' <summary>
    ''' The quotations this operation writes get oe_quo.SourceID 1, which is
    ''' QuotationSourceID.CurrentCATID.
    ''' </summary>
    <OperationContract()>
    Function QuotationCurrentInsert(ByVal dtRecords As DataTable, ByVal AccountID As Integer, ByVal ShipMethodID As Integer, ByVal QuotationNo As String, ByVal QuotationName As String, ByVal StatusID As Integer, ByVal CurrencyID As Integer, ByVal TransferOnlyQuotatonID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    ''' <summary>
    ''' The quotations this operation writes get SourceID 2 (Prospective) and StatusID 1 (active).
    ''' Unlike QuotationCurrentInsert, it reports only success or failure as a Boolean, not an
    ''' Integer.
    ''' </summary>
    <OperationContract()>
    Function QuotationNCInsert(ByVal dtRecords As DataTable, ByVal QuotationNo As String, ByVal QuotationName As String, CustomerName As String, DiscountPercentage As Decimal, ShipMethodID As Integer, eMail As String, TelNo As String, Contact As String, AddLine1 As String, AddLine2 As String, AddLine3 As String, AddPostCode As String, AddCountry As String, RegionID As Integer, taxLocationID As Integer, ByVal TypeID As Integer, CurrencyID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean

    ''' <summary>
    ''' rpt picks the listing by its numeric value. 2, 3 and 5 open index lists, 4 lists one
    ''' account's quotations, and 1, 6 and 7 load one header. QuoteID and current both send 7, so a
    ''' screen using either name gets the same current header.
    ''' </summary>
    <OperationContract()>
    Function QuotationHdrs(ByVal gl As serviceDataContracts.glData, ByVal rpt As Quotations, ByVal OptionalAccountID As Integer, OptionalQuotationID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function QuotationItemsLoad(ByVal QuotationID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    ''' <summary>
    ''' StatusID takes the quotation values of statuses: 0 for None and 1 for active.
    ''' </summary>
    <OperationContract()>
    Sub QuotationCurrentHdrUpdate(ByVal QuotationID As Integer, ByVal QuotationName As String, ByVal StatusID As Integer, ByVal UserID As Integer, ByVal userS As String)

    ''' <summary>
    ''' A Delete value of 99 (statuses.DeletedfromQuote) is what the account page sends to delete a
    ''' quotation. The enum's Updated value only records the contact.
    ''' </summary>
    <OperationContract()>
    Sub QuotationStatusUpdate(ByVal QuotationID As Integer, Delete As Integer, ByVal UserID As Integer, ByVal userS As String)

    ''' <summary>
    ''' This operation returns an Integer, while QuotationCurrentHdrUpdate, the matching update for
    ''' current quotations, is a Sub with no result.
    ''' </summary>
    <OperationContract()>
    Function QuotationProspectiveHdrUpdate(QuoID As Integer, QuotationName As String, Contact As String, eMail As String, telNo As String, CustomerName As String, ByVal UserID As Integer, ByVal userS As String) As Integer
    '*******************************************************************************************************************

    <OperationContract()>
    Function activitySummaryOE(ByVal gl As serviceDataContracts.glData, ByVal UserID As Integer, ByVal userS As String) As DataSet

    <OperationContract()>
    Function activitySummarySP(ByVal gl As serviceDataContracts.glData, ByVal rptType As String, ByVal UserID As Integer, ByVal userS As String) As DataSet

    <OperationContract()>
    Function reInstateWorkOrderID(WorkOrderID As Integer, UserID As Integer, UserS As String) As Integer

    ''' <summary>
    ''' updateAction is passed as a String here, as in ContactLogUpdate, VoucherRecordUpdate and
    ''' ContractUpdate.
    ''' </summary>
    <OperationContract()>
    Function DiscountUpdate(DiscountID As Integer, discName As String, disDescription As String, StatusID As Integer, Percentage As Decimal, updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function DiscountIndex(ByVal gl As serviceDataContracts.glData, ByVal rptType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function VoucherVerify(RecordID As Long, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' filterID accepts the jrSummaryFilter values and the plain numbers 0, 1 and 5. 2 is a date
    ''' range and 3 means unposted. 4, the value the posting dialogs send, lists every unposted
    ''' usage regardless of AccountID's customer.
    ''' </summary>
    <OperationContract()>
    Function VoucherJournalLoad(ByVal gl As serviceDataContracts.glData, ByVal AccountID As Integer, ByVal filterID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function VoucherRecordUpdate(ByVal RecordID As Integer, ByVal CodeID As Integer, ByVal AccountID As Integer, ByVal Days As Integer, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function CustomerNameVerify(ByVal accName As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function CustomerUserNameVerify(userName As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function CustomerDelete(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function CustomerInsert(ByVal Name As String, ByVal PriceTypeID As Integer, CurrencyID As Integer, ByVal CustomerStatusID As Integer, ByVal RegionID As Integer, ByVal ShipMethodID As Integer, ByVal TaxCodeID As Integer, ByVal creditlimit As Decimal, ByVal taxno As String, ByVal debitorsID As Integer, ByVal EquityAccountID As Integer, ByVal OpeningBalance As Decimal, ByVal Website As String, ByVal UserName As String, ByVal PassWord As String, UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function CustomerImport(ByVal dt As DataTable, ByVal addressnameaccounts As String, ByVal addressnameshipto As String, ByVal debitorsID As Integer, EquityAccountID As Integer, UserID As Integer, ByVal userS As String) As Boolean

    ''' <summary>
    ''' Column is an Integer position while searchString is free text, so the two must be sent as a
    ''' consistent pair.
    ''' </summary>
    <OperationContract()>
    Function CustomerFind(ByVal rptType As String, ByVal Column As Integer, ByVal searchString As String, ByVal RestrictedSearch As Boolean, ByVal ListActiveAccounts As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function CustomerUpdate(ByVal AccountID As Integer, ByVal AccountName As String, ByVal PriceTypeID As Integer, ByVal CustomerStatusID As Integer, ByVal RegionID As Integer, ByVal CreditLimit As String, ByVal ShipMethodID As Integer, ByVal TaxNo As String, ByVal TaxCodeID As Integer, ByVal Discount As String, ByVal Website As String, ByVal IsActive As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function CustomerLoginUpdate(ByVal AccountID As Integer, ByVal Crux As String, ByVal CeeFer As String, ByVal UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function ContractHdrVerify(ByVal AccountID As Integer, ContractNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function ContractsLoad(ByVal AccountID As Integer, Ledger As String, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function ContractsInsert(dt As DataTable, Ledger As String, AccountID As Integer, UserID As Integer, ByVal userS As String) As Integer

    <OperationContract()>
    Function ContractUpdate(ByVal TransactionID As Long, ByVal AccountID As Integer, ByVal ContractNo As String, ByVal MinQty As Integer, ByVal UnitPrice As Decimal, ByVal LeadTime As Integer, ByVal DefaultContract As Boolean, Ledger As String, uomID As Integer, updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer

    ''' <summary>
    ''' rptType is a String here, but DiscountIndex and rptSalesShipmentsPeriod take their report
    ''' selector as an Integer.
    ''' </summary>
    <OperationContract()>
    Function CustomerListLoad(ByVal rptType As String, ByVal StatusID As Integer, ByVal ListActiveAccounts As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function rptAttributesSL(ByVal Attribute As String, ByVal gl As serviceDataContracts.glData, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function CustomerActivityItemShipments(ByVal gl As serviceDataContracts.glData, ByVal OptionalAccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

    ''' <summary>
    ''' Balance, excludeZeroBalance and IncludeCredit are separate arguments, so the caller must
    ''' send all three even when only the balance threshold matters.
    ''' </summary>
    <OperationContract()>
    Function indexRptByBalanceSL(ByVal gl As serviceDataContracts.glData, ByVal Balance As Decimal, ByVal excludeZeroBalance As Boolean, IncludeCredit As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataSet

    <OperationContract()>
    Function NewCustomersAdded(ByVal gl As serviceDataContracts.glData, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function activitySummaryMainPage(ByVal gl As serviceDataContracts.glData, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet

    <OperationContract()>
    Function CustomerActivityShipments(ByVal gl As serviceDataContracts.glData, ByVal UserID As Integer, ByVal userS As String) As DataTable

    <OperationContract()>
    Function activitySummaryQuotes(ByVal AccountID As Integer, ByVal gl As serviceDataContracts.glData, ByVal UserID As Integer, ByVal userS As String) As DataSet

    ''' <summary>
    ''' This report takes a day count and no glData, unlike most reports in this contract.
    ''' </summary>
    <OperationContract()>
    Function creditControlAnaysis(ByVal Days As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet

    ''' <summary>
    ''' The Optional prefix exists only in the parameter names. WCF operations have no optional
    ''' arguments, so every caller sends a value for each one.
    ''' </summary>
    <OperationContract()>
    Function rptSalesShipmentsPeriod(ByVal gl As serviceDataContracts.glData, ByVal OptionalStatusID As Integer, ByVal OptionalAccountID As Integer, ByVal OptionalItemNo As String, ByVal rptType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet

    ''' <summary>
    ''' rpttype is a String here, while the previous report takes rptType as an Integer.
    ''' </summary>
    <OperationContract()>
    Function rptPeriodSalesOrdersReceived(ByVal gl As serviceDataContracts.glData, ByVal AccountID As Integer, ByVal rpttype As String, ByVal AlternateLineNoSearch As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
End Interface
