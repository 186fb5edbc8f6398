Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Security.Permissions

''' <summary>
''' No Name or Namespace is set, so the contract takes the interface name and the WCF default
''' namespace. Each operation's action is built from those plus the method name. Renaming the
''' interface or any method therefore changes what clients must send, and existing proxies stop
''' working. The VB Namespace above has no effect on the contract namespace.
''' </summary>
<ServiceContract()>
Public Interface IOperations

#Region "Debit Control Contracts"
    ''' <summary>
    ''' No operation declares a FaultContract, so an exception thrown by the service reaches the
    ''' client as an untyped fault. Unless the service is set to include exception details, the
    ''' client does not see the server's message. All operations except ItemDetailsUpdate end
    ''' with the pair UserID and userS, spelled UserS in some of them.
    ''' </summary>
    <OperationContract()> Function debitControlAnaysis(Days As Integer, UserID As Integer, userS As String) As DataSet
#End Region

#Region "Purchasing Contracts"
    ''' <summary>
    ''' A DataTable sent through this contract must have its TableName set, or serializing it
    ''' throws. This holds for every DataTable parameter and every DataTable returned here,
    ''' including the tables inside a returned DataSet.
    ''' </summary>
    <OperationContract()> Function SupplierImport(dt As DataTable, addressname As String, creditorsID As Integer, EquityAccountID As Integer, CopyInvoiceAddressToAll As Boolean, UserID As Integer, userS As String) As Boolean
    ''' <summary>
    ''' No operation sets IsOneWay, so every call is request-reply. Even calls that return only
    ''' a Boolean or an Integer keep the client waiting until the service replies or the call
    ''' times out.
    ''' </summary>
    <OperationContract()> Function SupplierInsert(Name As String, SupplierTypeID As Integer, CurrencyID As Integer, SupplierStatusID As Integer, RegionID As Integer, ShipMethodID As Integer, TaxCodeID As Integer, creditlimit As Decimal, taxno As String, CreditorsID As Integer, EquityAccountID As Integer, OpeningBalance As Decimal, webSite As String, UserName As String, PassWord As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' RestrictedSearch and ListActiveAccounts are two separate Boolean elements, so a client sets
    ''' each flag on its own. Column is a plain Integer, and the contract puts no range on it, so
    ''' any value reaches the service unchanged.
    ''' </summary>
    <OperationContract()> Function SupplierFind(rptType As String, Column As Integer, searchString As String, RestrictedSearch As Boolean, ListActiveAccounts As Boolean, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' StatusID is sent as a bare Integer with no enum behind it. The contract cannot reject an
    ''' unknown status, and it passes straight to the service.
    ''' </summary>
    <OperationContract()> Function SupplierListLoad(rptType As String, StatusID As Integer, ListActiveAccounts As Boolean, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Creditlimit is a String here while SupplierInsert takes creditlimit as Decimal. A client
    ''' holding a Decimal must turn it into text itself, and the text form it writes is what the
    ''' service receives.
    ''' </summary>
    <OperationContract()> Function SupplierUpdate(AccountID As Integer, AccountName As String, StatusID As Integer, TypeID As Integer, Creditlimit As String, ShipMethodID As Integer, TaxNo As String, LocCodeID As Integer, RegionID As Integer, Website As String, updateAction As String, IsActive As Boolean, UserID As Integer, userS As String) As Integer

    ''' <summary>
    ''' crux and ceefer are plain String elements of the request, so they travel under those element
    ''' names. The contract applies no encoding or check of its own to them.
    ''' </summary>
    <OperationContract()> Function SupplierLoginUpdate(AccountID As Integer, crux As String, ceefer As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' The result is a DataTable rather than a Boolean, so the contract gives no yes or no answer.
    ''' The caller reads the outcome from the returned rows.
    ''' </summary>
    <OperationContract()> Function SupplierNameVerify(accName As String, UserID As Integer, userS As String) As DataTable

    'supplier user name verify
    <OperationContract()> Function SupplierUserNameVerify(userName As String, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' glData is shared by many operations in this contract. Adding, removing or renaming one
    ''' of its data members changes the messages of all of them at once.
    ''' </summary>
    <OperationContract()> Function rptPurchaseSummary(Attribute As String, gl As serviceDataContracts.glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Balance is a Decimal, so its exact value goes as an xs:decimal with no binary rounding.
    ''' excludeZeroBalance and IncludeDebit are independent flags, and all four combinations can be
    ''' sent.
    ''' </summary>
    <OperationContract()> Function indexRptByBalance(gl As serviceDataContracts.glData, Balance As Decimal, excludeZeroBalance As Boolean, IncludeDebit As Boolean, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' rptType is free text. The contract does not limit its values, so a misspelt report key is
    ''' not caught until the service handles it.
    ''' </summary>
    <OperationContract()> Function SupplierActivitySummary(gl As serviceDataContracts.glData, AccountID As Integer, rptType As String, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' Apart from the caller pair, this takes only the shared glData argument. Any filtering it
    ''' does comes from that type's members.
    ''' </summary>
    <OperationContract()> Function SupplierActivityReceiving(gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This has the same shape as SupplierActivityReceiving plus AccountID. A client moving between
    ''' the two only needs to add that one element.
    ''' </summary>
    <OperationContract()> Function SupplierActivityItemsReceived(gl As serviceDataContracts.glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable

#Region "Purchase Orders Contracts"
    ''' <summary>
    ''' A DataSet or DataTable result is written as XML together with its schema, so large
    ''' results grow quickly. They can pass the binding's received-message limit. That limit is
    ''' 65,536 bytes by default unless configuration raises it on the receiving side.
    ''' </summary>
    <OperationContract()> Function poLinesLoad(AccountID As Integer, OrderLoaded As Boolean, OptionalAddressIDFilter As Integer, OptionalShipMethodIFilter As Integer, OptionalDSFilter As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' AckDate is a String while poLineUpdate takes its date as Date. As text it escapes the
    ''' time-zone shift of a Date, but the contract fixes no date format. ShipMethodID, AccountID
    ''' and the other keys apply to the whole call, not to each row of dt.
    ''' </summary>
    <OperationContract()> Function poLinesPrtUpdate(dt As DataTable, AckDate As String, ShipMethodID As Integer, AccountID As Integer, StatusID As Integer, CurrencyID As Integer, AddressID As Integer, dsLine As Integer, dsCustomerID As Integer, UserID As Integer, userS As String) As Boolean
    ''' <summary>
    ''' isDropShip is an Integer, not a Boolean. The contract accepts any integer value for it, not
    ''' just two states.
    ''' </summary>
    <OperationContract()> Function poLineAddressUpdate(JobNoID As Integer, AddressID As Integer, ShipMethodID As Integer, isDropShip As Integer, CustomerID As Integer, UserID As Integer, userS As String) As Boolean

    ''' <summary>
    ''' A Date travels with its DateTimeKind. A Local value is sent with the sender's UTC offset
    ''' and read back as local time on the receiving machine. If client and service run in
    ''' different time zones, the clock time can shift.
    ''' </summary>
    <OperationContract()> Function poLineUpdate(JobNoID As Integer, OrderQty As Integer, StatusID As Integer, DateRequired As Date, AckDate As String, ContractNo As String, UnitPrice As Decimal, AccountID As Integer, OrderLoaded As Boolean, uomID As Integer, UserID As Integer, userS As String) As Boolean

    ''' <summary>
    ''' OptionalAccountID is not optional on the wire, because the contract declares no optional
    ''' parameters. A client must always send some Integer for it.
    ''' </summary>
    <OperationContract()> Function poLinesAccountIndex(rptType As String, ShowPrintedList As Boolean, OptionalAccountID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This returns an Integer, while poLinesPrtUpdate, which also takes a DataTable of lines,
    ''' returns a Boolean. Callers of the two cannot check success the same way.
    ''' </summary>
    <OperationContract()> Function poLinesUpdateShipMethodID(dt As DataTable, ShipMethodID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' rpttype here is spelt in lower case. It is a different element name from rptType in other
    ''' operations, so a hand-written request must match this spelling exactly.
    ''' </summary>
    <OperationContract()> Function poCurrentOrdersLoad(gl As serviceDataContracts.glData, rpttype As String, AlternateLineNoSearch As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Parameter names become element names in the request message, and XML names are
    ''' case-sensitive even though VB names are not. This operation spells its last parameter
    ''' UserS while most operations spell it userS. Changing either spelling changes the message
    ''' for that operation alone, and clients built against the old name stop matching.
    ''' </summary>
    <OperationContract()> Function poJobDetailsLoad(JobNoID As Integer, UserID As Integer, UserS As String) As DataSet
#End Region
#End Region

#Region "BackOrder Contracts"
    ''' <summary>
    ''' This has the same parameter list and DataSet result as masActSum. The two are still separate
    ''' operations with separate actions.
    ''' </summary>
    <OperationContract()> Function plnActSum(gl As serviceDataContracts.glData, rptType As String, UserID As Integer, userS As String) As DataSet

#Region "Production Back Orders Contracts"
    ''' <summary>
    ''' The allocation is keyed by JobNoID and BatchID together. The Integer result is the only
    ''' feedback the client gets.
    ''' </summary>
    <OperationContract()> Function BatchAddJobAllocation(JobNoID As Integer, BatchID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Removal takes no BatchID, so the request names the job alone. The contract lets a job be
    ''' released without saying which batch it left.
    ''' </summary>
    <OperationContract()> Function BatchRemoveJobAllocation(JobNoID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' No operation in this contract carries a TransactionFlow attribute, so a client transaction
    ''' does not flow into the service. A sequence such as unreserving and then deleting a job is a
    ''' set of independent requests, and each one succeeds or fails on its own.
    ''' </summary>
    <OperationContract()> Function deleteJobNo(JobNoID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' StatusID is a bare Integer. Unlike the enum parameters elsewhere, an unknown value passes
    ''' serialization and reaches the service.
    ''' </summary>
    <OperationContract()> Function updateJobNoStatus(JobNoID As Integer, StatusID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Enum parameters are serialized by member name, so client and service need the same enum
    ''' definition. A value with no matching member cannot be serialized and fails the call.
    ''' Adding a member to the enum on one side only breaks calls that use the new value.
    ''' </summary>
    <OperationContract()> Function StockProductionIssue(WorkOrderID As Integer, dt As DataTable, TransactionTypeID As Integer, shipMethodID As Enum2.NonStockLocations, UserID As Integer, UserS As String) As Integer
    ''' <summary>
    ''' ParentItem and ParentJobNoID both describe the parent and are sent side by side. The
    ''' contract does not make them agree, so a client can send a pair that do not match.
    ''' </summary>
    <OperationContract()> Function AddItemToAssemblyOrder(ItemNumber As String, OrderQty As Integer, ParentItem As String, ParentJobNoID As Integer, AssyQty As Integer, UserID As Integer, UserS As String) As Integer
    ''' <summary>
    ''' This mixes a String date, NewAckDate, with a Date, DateReq, so only DateReq is subject to
    ''' DateTimeKind handling. updateAction is free text, unlike the enum used by SalePriceUpdate.
    ''' </summary>
    <OperationContract()> Function updateJobNo(JobNoID As Integer, NewAckDate As String, StatusID As Integer, BuildBuy As Boolean, reserveLine As Boolean, isBatch As Boolean, updateAction As String, DateReq As Date, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Only the quantity travels, as an Integer, so fractional quantities cannot be expressed
    ''' through this operation.
    ''' </summary>
    <OperationContract()> Function updateJobNoQty(JobNoID As Integer, OrderQty As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' This is another glData report keyed by AccountID. It shares the glData message shape with
    ''' every other report here.
    ''' </summary>
    <OperationContract()> Function loadSaleGrossProfit(gl As serviceDataContracts.glData, AccountID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Both RecordID and AlternateRecordNo must be supplied on every call. The contract does not
    ''' fix which one the service uses when both are set.
    ''' </summary>
    <OperationContract()> Function loadJobNoDetails(RecordID As Integer, AlternateRecordNo As String, ValidateOnly As Boolean, UserID As Integer, UserS As String) As DataSet
    ''' <summary>
    ''' LocationID is Int64 here but Integer in the other operations that take a location. A
    ''' value above the Integer range can be sent here but cannot be passed to those operations.
    ''' </summary>
    <OperationContract()> Function jobnoUseStock(JobNoID As Integer, LocationID As Int64, UseQty As Integer, isComp As Boolean, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' The conversion is named by JobNoID alone. The Integer result is the client's only signal of
    ''' what happened.
    ''' </summary>
    <OperationContract()> Function ConvertToStockOrder(JobNoID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Like deleteJobNo, this takes only the job key and the caller pair, so nothing in the request
    ''' says what state the job must be in first.
    ''' </summary>
    <OperationContract()> Function JobNoUnLoad(JobNoID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' The result is a single DataTable, so deleted orders come back as rows in one table rather
    ''' than as a set of tables.
    ''' </summary>
    <OperationContract()> Function loadDeletedOrders(gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' The change log is requested per JobNoID. A client wanting logs for several jobs must make
    ''' one request per job.
    ''' </summary>
    <OperationContract()> Function JobNoChangeLog(JobNoID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This returns the rows for one BatchID. It pairs by key with BatchAddJobAllocation and
    ''' BatchRemoveJobAllocation.
    ''' </summary>
    <OperationContract()> Function BackOrdersInBatch(BatchID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' WorkOrderID is the key here while the other job operations use JobNoID. These are distinct
    ''' element names on the wire.
    ''' </summary>
    <OperationContract()> Function loadCompletedJobNoIssueDetails(WorkOrderID As Integer, UserID As Integer, UserS As String) As DataSet
    ''' <summary>
    ''' gl comes sixth here, after five filter arguments, while most report operations put it first.
    ''' The client proxy keeps this order, so positional calls must follow it.
    ''' </summary>
    <OperationContract()> Function loadCurrentOrders(OptionalKey1 As String, BomFilterID As Integer, StatusFilterID As Integer, rptType As String, FilterID As Integer, gl As serviceDataContracts.glData, AlternateLineNoSearch2 As String, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' Linesfilter and Refresh also appear, with the same spelling, in getPickListDetail. Clients
    ''' can pass the same values to both.
    ''' </summary>
    <OperationContract()> Function currentBackOrdersReservedLocation(WorkOrderID As Integer, Linesfilter As Integer, Refresh As Boolean, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' The pick list is requested by ItemNumber as a String, not by a numeric key.
    ''' </summary>
    <OperationContract()> Function currentOrdersPickList(ItemNumber As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' rptType is an Integer here, though many operations take rptType as a String. A string report
    ''' key used elsewhere cannot be passed to this operation.
    ''' </summary>
    <OperationContract()> Function rptloadBatchedOrders(rptType As Integer, gl As serviceDataContracts.glData, ItemNumber As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' The Optional prefix on three parameters is only naming. Each one is still a required element
    ''' the client must send.
    ''' </summary>
    <OperationContract()> Function rptPurchasingPeriod(gl As serviceDataContracts.glData, OptionalStatusID As Integer, OptionalItemNo As String, OptionalAccountID As Integer, rpttype As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' rptType is a String here, unlike the Integer rptType in the operations next to it.
    ''' </summary>
    <OperationContract()> Function rptProductionPeriod(gl As serviceDataContracts.glData, rptType As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' rptType is an Integer, so the report choice is numeric for this operation.
    ''' </summary>
    <OperationContract()> Function rptSalesOrdersCompletedLocations(gl As serviceDataContracts.glData, rptType As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This has the same shape as rptSalesOrdersCompletedLocations plus AccountID, with rptType
    ''' again an Integer.
    ''' </summary>
    <OperationContract()> Function rptReceivingLocations(gl As serviceDataContracts.glData, rptType As Integer, AccountID As Integer, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' The request carries no filter at all, so the size of the reply depends wholly on the data
    ''' held by the service.
    ''' </summary>
    <OperationContract()> Function rptProductionOrphanBackOrders(UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' A DataSet is returned, so the result may hold several related tables in one reply.
    ''' </summary>
    <OperationContract()> Function rptloadSalesShippingConsignments(gl As serviceDataContracts.glData, AccountID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' OptionalKeyID and OptionalItemKey must still be sent, because "Optional" here is part of the
    ''' name and not a contract feature.
    ''' </summary>
    <OperationContract()> Function rptloadPeriodProductionRejects(gl As serviceDataContracts.glData, rptType As String, OptionalKeyID As Integer, OptionalItemKey As String, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' The filters come before gl here, the reverse of the usual order. Positional proxy calls must
    ''' respect this.
    ''' </summary>
    <OperationContract()> Function rptloadPeriodBuildVarCostCodeDetail(OptionalJobNoIDFilter As Integer, OptionalItemNumber As String, gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' This is the summary version of the detail operation above, and it takes only glData as its
    ''' filter.
    ''' </summary>
    <OperationContract()> Function rptloadPeriodBuildVarCostCodeSummary(gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' Like rptProductionOrphanBackOrders, this takes no filter, so every request has the same
    ''' shape.
    ''' </summary>
    <OperationContract()> Function rptRawMaterialDemand(UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' The lookup uses RecordID and AlternateRecordNo, plus OptionalStockOrderID, which is a
    ''' required element despite its name.
    ''' </summary>
    <OperationContract()> Function rptAssemblyDirectCost(RecordID As Integer, AlternateRecordNo As String, OptionalStockOrderID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' OutstandingOnly is an Integer, not a Boolean, so the contract allows values other than two
    ''' states.
    ''' </summary>
    <OperationContract()> Function rptProductionSimplifiedBom(WorkOrderID As Integer, OptionalStockOrderID As Integer, OutstandingOnly As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' ReportType is an Integer and is spelt out in full, a different element name from rptType.
    ''' </summary>
    <OperationContract()> Function currentBackOrdersReservedList(ItemNumber As String, ReportType As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' isWeek is a Boolean, so the contract offers only two period groupings here.
    ''' </summary>
    <OperationContract()> Function rptProductionTrends(OptionalItemNo As String, gl As serviceDataContracts.glData, rptType As String, OptionalAccountID As Integer, isWeek As Boolean, UserID As Integer, userS As String) As DataTable

#End Region

#Region "Manufacture Contracts"
    ''' <summary>
    ''' This spells its last parameter UserS, like poJobDetailsLoad, so it has the same
    ''' case-sensitive element name.
    ''' </summary>
    <OperationContract()> Function rptloadCompletedLineLocations(WorkOrderID As Integer, UserID As Integer, UserS As String) As DataSet
    ''' <summary>
    ''' rptType is an Integer here, matching rptSalesOrdersCompletedLocations rather than masActSum.
    ''' </summary>
    <OperationContract()> Function masOrdersCompleted(gl As serviceDataContracts.glData, rptType As Integer, UserID As Integer, userS As String) As DataTable
#End Region

#Region "Master Schedule Contracts"
    ''' <summary>
    ''' This shares its exact signature with plnActSum and differs only in its action name.
    ''' </summary>
    <OperationContract()> Function masActSum(gl As serviceDataContracts.glData, rptType As String, UserID As Integer, userS As String) As DataSet
#End Region

#End Region

#Region "Shipping Contracts"
    ''' <summary>
    ''' This has the same parameter list as poLinesUpdateShipMethodID. A contract cannot hold
    ''' two operations with the same name, so merging the two into VB overloads would need an
    ''' explicit Name on each OperationContract.
    ''' </summary>
    <OperationContract()> Function updateShipMethodID(dt As DataTable, ShipMethodID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' The result is a single String, and a null String comes back to the client as Nothing.
    ''' Callers should check for Nothing before using the reference.
    ''' </summary>
    <OperationContract()> Function getShippingRef(CompanyID As Integer, UserID As Integer, userS As String) As String
    ''' <summary>
    ''' The caller passes a DataSet together with sixteen scalar values. Packs is an Integer while
    ''' Pallets is a Decimal. dsAddress is a Boolean while poLineAddressUpdate sends its drop-ship
    ''' flag as an Integer.
    ''' </summary>
    <OperationContract()> Function updateShipping(ds As DataSet, TransactionTypeID As Integer, ShipmentLines As Integer, ShipmentCharges As Decimal, ShippingRefNo As String, AccountID As Integer, ShipMethodID As Integer, AddressID As Integer, TrackNo As String, Packs As Integer, NetWeight As Decimal, GrossWeight As Decimal, TypeGoods As String, Pallets As Decimal, TotalVolume As Decimal, dsAddress As Boolean, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' ForwardWindow is a bare Integer with no unit stated in the contract. getPickListDetail has a
    ''' parameter of the same name.
    ''' </summary>
    <OperationContract()> Function loadSalesOrders(AccountID As Integer, gl As serviceDataContracts.glData, ForwardWindow As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Unlike most reports, gl comes late here, after six other filters. Linesfilter and Refresh
    ''' match currentBackOrdersReservedLocation.
    ''' </summary>
    <OperationContract()> Function getPickListDetail(AccountID As Integer, ShipMethodID As Integer, AddressID As Integer, ForwardWindow As Integer, Linesfilter As Integer, Refresh As Boolean, gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' AccountID comes before gl here, while SupplierActivitySummary puts gl first. Code that
    ''' builds calls to both must keep the two orders apart.
    ''' </summary>
    <OperationContract()> Function activitySummaryShipping(AccountID As Integer, gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' ShipCharge is a Decimal, so the charge keeps its exact value when serialized.
    ''' </summary>
    <OperationContract()> Function updateShipTrackNo(RecordID As Integer, ShipNo As String, TrackNo As String, CarrierRef As String, ShipCharge As Decimal, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' This returns a single DataTable and looks the record up by RecordID or AlternateRecordNo,
    ''' like loadJobNoDetails.
    ''' </summary>
    <OperationContract()> Function ShippingHeader(RecordID As Integer, AlternateRecordNo As String, UserID As Integer, userS As String) As DataTable

#Region "Pick List"
    ''' <summary>
    ''' The status changes travel as rows of dt. The TableName rule for DataTables applies to this
    ''' parameter.
    ''' </summary>
    <OperationContract()> Function PickupdateSalesOrderPickListStatus(dt As DataTable, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' The line is named by WorkOrderID alone.
    ''' </summary>
    <OperationContract()> Function PickremoveSalesLineFromPickList(WorkOrderID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' PickID is an Integer here while ItemRemovePickLines takes PickID as a String. The same
    ''' identifier needs a different wire type in each operation.
    ''' </summary>
    <OperationContract()> Function PickupdatePickLocation(PickID As Integer, LocationID As Integer, PickQty As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Serialising a line is requested by PickID alone. The Integer result is the only feedback.
    ''' </summary>
    <OperationContract()> Function PickSerialiseLine(PickID As Integer, UserID As Integer, userS As String) As Integer

#End Region

#End Region

#Region "Inventory Reports Contract"

#Region "Master Lists inventory reports"
    ''' <summary>
    ''' rpt is typed with Enum1.RptNoDates, so the enum definition must match on both sides for the
    ''' call to serialize.
    ''' </summary>
    <OperationContract()> Function rptInventoryItemFilterList(rpt As gartara.Enum1.RptNoDates, FilterID As Integer, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' This uses a different enum, Enum1.InventoryLists, from rptInventoryItemFilterList, so a
    ''' value of one cannot be sent to the other.
    ''' </summary>
    <OperationContract()> Function rptInventoryLists(rpt As gartara.Enum1.InventoryLists, gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' filterBy and valMethod are free-text Strings, and the contract places no limit on the values
    ''' they may take.
    ''' </summary>
    <OperationContract()> Function rptInvValuation(filterBy As String, valMethod As String, gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' The operation name Attributes becomes part of its action. typeclassmatID and TypeClassMat
    ''' travel as two separate elements.
    ''' </summary>
    <OperationContract()> Function Attributes(typeclassmatID As Integer, TypeClassMat As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' rpttype is in lower case here, so its element name differs from rptType elsewhere.
    ''' </summary>
    <OperationContract()> Function rptInvUsage(gl As serviceDataContracts.glData, rpttype As String, UserID As Integer, userS As String) As DataTable

#Region "Assembly Contracts"
    ''' <summary>
    ''' Both filters are bare Integers with no enum, so the contract checks neither value.
    ''' </summary>
    <OperationContract()> Function rptInvAssyItemsIndex(CategoryID As Integer, LevelsID As Integer, UserID As Integer, userS As String) As DataTable
#End Region
#End Region

#Region "Inventory Debits Credits reports"
    ''' <summary>
    ''' The glData argument is named itd here, not gl. It has the same type but a different element
    ''' name in the request.
    ''' </summary>
    <OperationContract()> Function rptInvDebitCreditSummary(itd As serviceDataContracts.glData, isSummary As Boolean, TransactionTypeID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This uses itd again. TransactionTypeID and ItemNo narrow the detail to one transaction type
    ''' and one item.
    ''' </summary>
    <OperationContract()> Function rptInvDebitLineDetail(itd As serviceDataContracts.glData, TransactionTypeID As Integer, ItemNo As String, UserID As Integer, userS As String) As DataTable
#End Region
#Region "Inventory Stock Transfer"

    ''' <summary>
    ''' rpt and debitcredit are Strings, unlike the enum rpt in rptInventoryItemFilterList. This is
    ''' the third operation to name its glData parameter itd.
    ''' </summary>
    <OperationContract()> Function rptInvStockTransferLog(itd As serviceDataContracts.glData, BranchID As Integer, rpt As String, debitcredit As String, UserID As Integer, userS As String) As DataTable
#End Region
#Region "Stock Take reports"
    ''' <summary>
    ''' ItemNo is spelt without "ber" here, so its element name differs from ItemNumber in other
    ''' operations.
    ''' </summary>
    <OperationContract()> Function rptOrderLineDetails(gl As serviceDataContracts.glData, rptType As String, ItemNo As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' A single stock take is loaded by RecordID and returned as a DataSet.
    ''' </summary>
    <OperationContract()> Function rptStockTake(RecordID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' This lists stock takes for the glData range and returns one DataTable.
    ''' </summary>
    <OperationContract()> Function rptStockTakes(gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable
#End Region
#End Region

#Region "Receiving Contracts"
    ''' <summary>
    ''' Received lines arrive as rows of dt. AccountID and AdviceNoteNo apply to the whole call, not
    ''' to each row.
    ''' </summary>
    <OperationContract()> Function receiveOrderLines(dt As DataTable, AccountID As Integer, AdviceNoteNo As String, TransactionTypeID As Integer, UserID As Integer, userS As String) As Integer

#End Region

#Region "ReOrder Points Contracts"
    ''' <summary>
    ''' One DateRequired travels per call, so every row of dt is released against the same date
    ''' unless dt carries dates of its own.
    ''' </summary>
    <OperationContract()> Function releaseReOrderItemsAsJobNos(dt As DataTable, DateRequired As Date, UserID As Integer, userS As String) As Boolean
    ''' <summary>
    ''' The two Boolean flags and LocationTypeID are independent of each other, so any combination
    ''' can be sent.
    ''' </summary>
    <OperationContract()> Function loadReOrderItems(ShowAllTriggers As Boolean, ShowNegativeRequirements As Boolean, LocationTypeID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' ReOrderLevel and ReOrderQty can also be sent through ItemDetailsUpdate, so two operations
    ''' carry these values.
    ''' </summary>
    <OperationContract()> Function StockReOrderItemUpdate(ItemNumber As String, ReOrderLevel As Integer, ReOrderQty As Integer, UserID As Integer, userS As String) As Integer
#End Region

#Region "Planned Contracts"
    ''' <summary>
    ''' RequirementsLocationTypeID plays a part like LocationTypeID in loadReOrderItems but has a
    ''' different element name.
    ''' </summary>
    <OperationContract()> Function Planned(gl As serviceDataContracts.glData, ShowRequirements As Boolean, RequirementsLocationTypeID As Integer, UserID As Integer, userS As String) As DataTable
#End Region

#Region "Serial Number Contracts"
    ''' <summary>
    ''' Lots have no status parameter, while SerialHeaderUpdate adds statusID. Code shared between
    ''' the two must handle that extra element.
    ''' </summary>
    <OperationContract()> Function LotHeaderUpdate(RecordID As Integer, LocationID As Integer, ItemNumber As String, RecordNo As String, updateAction As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' This has the same shape as SerialHeaderList.
    ''' </summary>
    <OperationContract()> Function LotHeaderList(gl As serviceDataContracts.glData, ItemNoFilter As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' AlternativeRecordNo is a different element name from AlternateRecordNo, which other
    ''' operations use.
    ''' </summary>
    <OperationContract()> Function LotRecord(RecordID As Integer, AlternativeRecordNo As String, rptType As String, UserID As Integer, userS As String) As DataSet
#Region "Serial Contracts"
    ''' <summary>
    ''' This is LotHeaderUpdate plus statusID. updateAction is again free text.
    ''' </summary>
    <OperationContract()> Function SerialHeaderUpdate(RecordID As Integer, LocationID As Integer, ItemNumber As String, RecordNo As String, statusID As Integer, updateAction As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' This mirrors LotHeaderList.
    ''' </summary>
    <OperationContract()> Function SerialHeaderList(gl As serviceDataContracts.glData, ItemNoFilter As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This mirrors LotRecord, including the AlternativeRecordNo spelling.
    ''' </summary>
    <OperationContract()> Function SerialRecord(RecordID As Integer, AlternativeRecordNo As String, rptType As String, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' Serials are filtered by LocationID, ItemNumber and StatusID together.
    ''' </summary>
    <OperationContract()> Function SerialHeaderbyLocation(LocationID As Integer, ItemNumber As String, StatusID As Integer, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Every row of dt goes to the one LocationID sent with the call.
    ''' </summary>
    <OperationContract()> Function SerialMoveLocations(dt As DataTable, LocationID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' AlternateShipRecordID and SerialID are both required elements, so they are sent even when a
    ''' client has no value for them.
    ''' </summary>
    <OperationContract()> Function SerialShippingSerialisedLoad(WorkOrderID As Integer, AlternateShipRecordID As Integer, SerialID As Integer, UserID As Integer, userS As String) As DataTable
#End Region
#End Region

#Region "Sales Contract"

#Region "Sales Order Price List"
    ''' <summary>
    ''' The parameter is named ds but typed as a DataTable, so the TableName rule applies to it.
    ''' </summary>
    <OperationContract()> Function SalePriceTableInsert(ds As DataTable, UserID As Integer, userS As String) As Boolean
    ''' <summary>
    ''' Percentage is a Decimal and is applied across one CategoryID and PriceTypeID pair per call.
    ''' </summary>
    <OperationContract()> Function SalePricePercentageUpdate(CategoryID As Integer, PriceTypeID As Integer, Percentage As Decimal, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' This returns a DataSet filtered by ItemNumber, CategoryID and PriceTypeID together.
    ''' </summary>
    <OperationContract()> Function SalePricesLoad(ItemNumber As String, CategoryID As Integer, PriceTypeID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' ua is typed with Enum2.UpdateAction, while most update operations take updateAction as a
    ''' String. Here an unknown action fails at serialization instead of reaching the service.
    ''' </summary>
    <OperationContract()> Function SalePriceUpdate(RecordID As Integer, ItemNoInsertOnly As String, PriceTypeIDInsertOnly As Integer, uomID As Integer, UnitPrice As Decimal, LeadTime As Integer, QtyBreak As Integer, ua As Enum2.UpdateAction, UserID As Integer, userS As String) As Integer

#End Region

#End Region

#Region "Stock Control Contracts"
#Region "Cost Codes Contracts"
    ''' <summary>
    ''' The result is a Long, wider than the Integer most updates return, so callers must not narrow
    ''' it to Integer without a check.
    ''' </summary>
    <OperationContract()> Function CostCodesUpdate(RecordID As Integer, ItemNoInsertOnly As String, CodeID As Integer, UnitValue As Decimal, Units As Decimal, updateAction As String, UserID As Integer, userS As String) As Long
    ''' <summary>
    ''' Cost codes are filtered by ItemNumber and CodeTypeID.
    ''' </summary>
    <OperationContract()> Function CostCodesLoad(ItemNumber As String, CodeTypeID As Integer, UserID As Integer, userS As String) As DataTable
#End Region

#Region "Item Contracts"

    ''' <summary>
    ''' This is filtered by CategoryID and ItemNumber together.
    ''' </summary>
    <OperationContract()> Function ItemListBasic(CategoryID As Integer, ItemNumber As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Alternative suppliers come back as a DataSet, so the reply may hold several tables.
    ''' </summary>
    <OperationContract()> Function ItemAltSuppliersLoad(ItemNumber As String, UserID As Integer, userS As String) As DataSet

    ''' <summary>
    ''' ValidateHeaderOnly is one flag on the same operation rather than a separate validate call.
    ''' </summary>
    <OperationContract()> Function ItemHeader(ItemNumber As String, ValidateHeaderOnly As Boolean, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' This is the DataSet version of ItemHeader and has no validate flag.
    ''' </summary>
    <OperationContract()> Function ItemHeaderPlus(ItemNumber As String, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' EAN is an Int64 here but a String in ItemDetailsUpdate. As a number it cannot keep leading
    ''' zeros, so a code that starts with 0 loses them when converted.
    ''' </summary>
    <OperationContract()> Function EANHeader(EAN As Int64, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' matchString is sent as given. The contract does no trimming or pattern handling.
    ''' </summary>
    <OperationContract()> Function ItemMatch(matchString As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' getNextset lets the same request shape ask for a further page. The client decides when to
    ''' set it.
    ''' </summary>
    <OperationContract()> Function ItemMultiColumnSearch(AttributeID As Integer, ItemString As String, PrimarySearch As Integer, getNextset As Boolean, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Each parameter is a separate element in the request, and clients send them by name.
    ''' Adding, removing or renaming one means every client proxy must be regenerated before it
    ''' can call this operation again.
    ''' </summary>
    <OperationContract()>
    Function ItemDetailsUpdate(ItemNo As String,
                               Weight As Decimal,
                               GrossWeight As Decimal,
                               ReOrderLevel As Integer,
                               ReOrderQty As Integer,
                               BaseUnitID As Integer,
                               NonStock As Boolean,
                               Itemdesc As String,
                               SupplierDesc As String,
                               BuildBuy As Integer,
                               LevelsID As Integer,
                               ItemTypeID As Integer,
                               ItemMaterialID As Integer,
                               SizeL As Decimal,
                               SizeW As Decimal,
                               SizeH As Decimal,
                               EAN As String,
                               clrID As Integer,
                               sizeID As Integer,
                               brdID As Integer,
                               LotReq As Boolean,
                               SerReq As Boolean
                               ) As Integer

    ''' <summary>
    ''' Build details are loaded as a DataTable and changed through ItemBuildDetailsUpdate.
    ''' </summary>
    <OperationContract()> Function ItemBuildDetailsLoad(ItemNumber As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Source details come back as a DataSet and are changed through ItemSourceDetailsUpdate.
    ''' </summary>
    <OperationContract()> Function ItemSourceDetailsLoad(ItemNumber As String, UserID As Integer, userS As String) As DataSet

    ''' <summary>
    ''' BuildDetails, RevisionNo and ProcessID are all Strings, so their formats are not checked by
    ''' the contract.
    ''' </summary>
    <OperationContract()> Function ItemBuildDetailsUpdate(ItemNo As String, BuildDetails As String, RevisionNo As String, ProcessID As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' ResetCosts is an Integer while Discontinued is a Boolean, so the two flag-like values use
    ''' different wire types.
    ''' </summary>
    <OperationContract()> Function ItemSourceDetailsUpdate(ItemNo As String, LeadTime As Integer, ResetCosts As Integer, Discontinued As Boolean, Manufacturer As String, UserID As Integer, userS As String) As Integer

    ''' <summary>
    ''' ShowSales is a Boolean filter on top of the glData range.
    ''' </summary>
    <OperationContract()> Function ItemMasterScheduleOrdersLoad(gl As serviceDataContracts.glData, ItemNumber As String, ShowSales As Boolean, UserID As Integer, userS As String) As DataSet

    ''' <summary>
    ''' With no As clause this Function returns Object. Whatever runtime type the service returns
    ''' must be known to the serializer for the reply to go through.
    ''' </summary>
    <OperationContract()> Function ItemDelete(ItemNumber As String, UserID As Integer, userS As String)

    ''' <summary>
    ''' Similar and updateAction are both free text, with the same kind of string action as
    ''' CostCodesUpdate.
    ''' </summary>
    <OperationContract()> Function ItemSimilarUpdate(ItemNumber As String, Similar As String, updateAction As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Similar items are returned as a DataSet.
    ''' </summary>
    <OperationContract()> Function ItemloadSimilar(ItemNumber As String, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' PickID is a String here, unlike the Integer PickID in the pick-list operations.
    ''' AlternateByItemNumber is a second, string key.
    ''' </summary>
    <OperationContract()> Function ItemRemovePickLines(PickID As String, AlternateByItemNumber As String, UserID As Integer, userS As String) As Integer

#End Region

#Region "Stock Valuation Contracts"
    ''' <summary>
    ''' unitPrice is a Decimal, so the value keeps its exact digits on the wire.
    ''' </summary>
    <OperationContract()> Function ItemAvgInvValUpdate(ItemNumber As String, unitPrice As Decimal, UserID As Integer, userS As String) As Integer
#End Region

#Region "Stock Take Contracts"
    ''' <summary>
    ''' The parameter named all is an Integer, not a Boolean, so the contract allows values other
    ''' than two states.
    ''' </summary>
    <OperationContract()> Function ItemCount(gl As serviceDataContracts.glData, all As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' LocationTypeID narrows the stock returned for the item.
    ''' </summary>
    <OperationContract()> Function ItemStockLoad(ItemNumber As String, LocationTypeID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' dt is a serviceDataContracts.TemplateData, the same type StockTrnDatatable takes. A change
    ''' to that type changes both messages at once. UserS is capitalised here.
    ''' </summary>
    <OperationContract()> Function ItemBranchDebits(dt As serviceDataContracts.TemplateData, dc As String, TransactionTypeID As Integer, Reference As String, BranchID As Integer, UserID As Integer, UserS As String) As Integer

#End Region

#Region "Stock Contracts"
    ''' <summary>
    ''' New items travel as rows of dt, and the result is a single Boolean for the whole table.
    ''' </summary>
    <OperationContract()> Function ItemsInsert(dt As DataTable, UserID As Integer, userS As String) As Boolean
    ''' <summary>
    ''' rptTypeID selects the kind of batch update and is a bare Integer.
    ''' </summary>
    <OperationContract()> Function ItemsBatchUpdates(dt As DataTable, rptTypeID As Integer, UserID As Integer, userS As String) As Boolean

#Region "Reservations Contracts"

    ''' <summary>
    ''' Unreserving is keyed by ItemNumber alone.
    ''' </summary>
    <OperationContract()> Function ReservationUnReserveItem(ItemNumber As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' This unreserves by JobNoID alone.
    ''' </summary>
    <OperationContract()> Function ReservationUnReserveJob(JobNoID As Integer, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' RQty limits the amount released at one LocationID for the job.
    ''' </summary>
    <OperationContract()> Function ReservationUnReserveJobLoc(JobNoID As Integer, LocationID As Integer, RQty As Integer, UserID As Integer, userS As String) As Integer
#End Region

#Region "Catalogue Contracts"
    ''' <summary>
    ''' RecordID and the result are both Int64, like CatImgUpdate, so clients must not narrow them
    ''' to Integer.
    ''' </summary>
    <OperationContract()> Function CatSpecUpdate(ItemNumber As String, LineDescription As String, RecordID As Int64, updateAction As String, UserID As Integer, userS As String) As Int64
    ''' <summary>
    ''' The catalogue text goes as three Strings. The contract sets no length limit, but the
    ''' binding's message size limit still applies.
    ''' </summary>
    <OperationContract()> Function CatTextUpdate(ItemNumber As String, displaytitle As String, DisplayDescription As String, BodyText As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' PriceTypeID chooses which prices come back with the item.
    ''' </summary>
    <OperationContract()> Function CatItemLoad(ItemNumber As String, PriceTypeID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' Splitting the parameters over several lines has no effect on the contract.
    ''' </summary>
    <OperationContract()> Function CatPriceList(
ItemTypeID As Integer,
PriceTypeID As Integer,
ItemNo As String,
UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' ImageID is a String while RecordID is an Int64, and the result is an Int64.
    ''' </summary>
    <OperationContract()> Function CatImgUpdate(RecordID As Int64, ItemNumber As String, ImageID As String, CaptionText As String, ViewID As Integer, updateAction As String, UserID As Integer, userS As String) As Int64
    ''' <summary>
    ''' OptionalItemNumberFilter must still be sent on every call.
    ''' </summary>
    <OperationContract()> Function CatItemImageFileNamesLoad(OptionalItemNumberFilter As String, UserID As Integer, userS As String) As DataTable

    ''' <summary>
    ''' SaveImageToDatabase is one flag that applies to every row of dt.
    ''' </summary>
    <OperationContract()> Function CatImageImportFileNames(dt As DataTable, SaveImageToDatabase As Boolean, UserID As Integer, userS As String) As Integer

#End Region

#Region "Category Contracts"
    ''' <summary>
    ''' This returns a DataSet for one CategoryID.
    ''' </summary>
    <OperationContract()> Function CategoryBranchLoad(CategoryID As Integer, UserID As Integer, userS As String) As DataSet
    ''' <summary>
    ''' ParentCategoryID and CategoryID are both sent, and the action is free text.
    ''' </summary>
    <OperationContract()> Function CategoryUpdateAction(ParentCategoryID As Integer, CategoryID As Integer, Category As String, updateAction As String, UserID As Integer, userS As String) As Integer

#End Region

#End Region

#Region "Stock Take Contracts"
    ''' <summary>
    ''' Region names repeat in this file, but regions have no effect on the contract or its actions.
    ''' </summary>
    <OperationContract()> Function StockTakeRecordUpdate(recordID As Integer, StatusID As Integer, RecordName As String, updateAction As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' qty is an Integer and is sent together with LocationID and RecordID.
    ''' </summary>
    <OperationContract()> Function ItemLocationOverWriteStock(RecordID As Integer, qty As Integer, LocationID As Integer, UserID As Integer, userS As String) As Integer
#End Region

#Region "Stock Contracts"
    ''' <summary>
    ''' dc is a String and is not tied to an enum. OpeningValue is a Decimal.
    ''' </summary>
    <OperationContract()> Function ItemLocationDebitCredit(ItemNo As String, dc As String, Qty As Integer, LocationID As Integer, TransactionTypeID As Integer, Reference As String, OpeningValue As Decimal, UserID As Integer, UserS As String) As Integer
    ''' <summary>
    ''' All rows of dt share one Reference and one TransactionTypeID.
    ''' </summary>
    <OperationContract()> Function ItemLocationTransfer(dt As DataTable, Reference As String, TransactionTypeID As Integer, UserID As Integer, UserS As String) As Integer
    ''' <summary>
    ''' This takes the same TemplateData type as ItemBranchDebits but has no BranchID.
    ''' </summary>
    <OperationContract()> Function StockTrnDatatable(dt As serviceDataContracts.TemplateData, dc As String, TransactionTypeID As Integer, Reference As String, UserID As Integer, UserS As String) As Integer
#End Region

#End Region

#Region "billOfMaterials Contracts"

    ''' <summary>
    ''' ShowItem2Only is a String, not a Boolean, so the contract does not limit it to two states.
    ''' </summary>
    <OperationContract()> Function bmLoad(ItemNumber As String, ShowItem2Only As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Qty is an Integer, so fractional quantities cannot be recorded through this operation.
    ''' </summary>
    <OperationContract()> Function bmRecordUpdate(ItemNumber As String, Item2 As String, Qty As Integer, updateAction As String, UserID As Integer, userS As String) As Integer
    ''' <summary>
    ''' Where-used is requested by ItemNumber alone.
    ''' </summary>
    <OperationContract()> Function bmWhereUsed(ItemNumber As String, UserID As Integer, userS As String) As DataTable
    ''' <summary>
    ''' Here gl comes after three filters, and rptType is an Integer.
    ''' </summary>
    <OperationContract()> Function bmRevisionsLoad(ItemNumber As String, rptType As Integer, ShowAll As Boolean, gl As serviceDataContracts.glData, UserID As Integer, userS As String) As DataTable

#End Region

End Interface
