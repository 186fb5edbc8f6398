' Declares the WCF service contract for the company service: the calls a client can make for
' company settings, addresses, transaction templates, tax codes and locations, currencies, users
' and roles, plants and equipment, item locations, stock reports and database details. The
' interface fixes only the shape of each call; the implementing class supplies all behaviour.
' Results come back as DataSet, DataTable, Integer, Boolean, String or a byte array, or nothing
' for the Sub operations. Most operations end with a UserID integer and a userS string, so each
' call carries the caller's identity itself. Structured arguments use glData, TemplateData and
' imageData, and enum members from Enum1 and Enum2.
Imports System.ServiceModel
Imports gartara.serviceDataContracts


''' <summary>
''' ServiceContract exposes only the members marked OperationContract. By default each operation's
''' wire name is its method name and its parameters travel as named, ordered message parts.
''' Renaming, reordering or retyping a parameter therefore breaks clients built from the old
''' contract, even when the implementing class still compiles.
''' </summary>
<ServiceContract()> Public Interface ICompany


''' <summary>
''' The requested action arrives as free text in updateAction. uomUpdate and ItemLocationUpdate take
''' Enum2.UpdateAction instead. The accepted strings are decided by the implementation, so the
''' compiler cannot catch a misspelt action on the client side.
''' </summary>
<OperationContract()> Function clrUpdate(ByVal CodeID As Integer, ByVal Code As String, ByVal CodeName As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer

''' <summary>
''' Enum2.UpdateAction and Enum2.UOMType cross the wire by member name, not by number. Renaming a
''' member breaks existing clients even if its numeric value stays the same.
''' </summary>
<OperationContract()> Function uomUpdate(ByVal uomID As Integer, ByVal uomDescription As String, ByVal multiple As Decimal, ByVal ParentID As Integer, ByVal ua As Enum2.UpdateAction, ByVal TypeID As Enum2.UOMType, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function attribInsert(ByVal UserID As Integer, ByVal userS As String, ByVal CodeDescription As String, ByVal tableName As String, ByVal Value As Decimal, ByVal Code As String) As Integer

''' <summary>
''' A returned DataSet is serialized together with its schema. Any DataTable inside it, or one
''' returned alone as elsewhere in this contract, must have its TableName set, or WCF fails to
''' serialize the reply.
''' </summary>
<OperationContract()> Function loadInventoryAttributesEditable(ByVal CountAssociations As Boolean) As DataSet

''' <summary>
''' Like loadInventoryAttributesEditable, oeAttributesload, getAttributesCU, Connect and the DB
''' operations at the end, this takes no UserID or userS. Nothing in its signature identifies the
''' caller.
''' </summary>
<OperationContract()> Function loadInventoryAttributesNonEditable() As DataSet
<OperationContract()> Function loadSuppAttributes(ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function oeAttributesload(ByVal CountAssociations As Boolean) As DataSet

<OperationContract()> Function removeTypeAttribute(ByVal AttributeTypeID As Integer, ByVal Attribute As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function updateTypeAttribute(ByVal AttributeTypeID As Integer, ByVal Attribute As String, ByVal Description As String, ByVal Value As String, ByVal Code As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function getAttributesCU(ByVal CountAssociations As Boolean) As DataSet
<OperationContract()> Function loadMailServerDetails(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
''' <summary>
''' Reads and writes of the mail server settings are keyed by AccountID, matching
''' loadMailServerDetails. All the settings travel as separate parameters in one call, and PortNo is
''' Int32, the same type as Integer.
''' </summary>
<OperationContract()> Function updateMailServer(ByVal AccountID As Integer, ByVal Server As String, ByVal UserName As String, ByVal Password As String, ByVal enableSSL As Boolean, ByVal mailHTML As Boolean, ByVal PortNo As Int32, ByVal SMTPAlways As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer

<OperationContract()> Function AppLabelsLoad(ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function address_delete(ByVal adrID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean
''' <summary>
''' Returns Integer, while address_update, address_delete and address_updateDefault return Boolean,
''' so a client handles two kinds of result across the address calls. DefaultA, TypeName, TypeID and
''' CopyToAll are sent on both insert and update.
''' </summary>
<OperationContract()> Function address_insert(ByVal sourceID As Integer, ByVal AccountID As Integer, ByVal addLine1 As String, ByVal addLine2 As String, ByVal addline3 As String, ByVal postcode As String, ByVal country As String, ByVal telno As String, _
                                              ByVal email As String, ByVal FaxNo As String, ByVal contact As String, ByVal DefaultA As Boolean, ByVal TypeName As String, ByVal TypeID As Integer, ByVal CopyToAll As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
''' <summary>
''' Carries the same address fields as address_insert but is keyed by AddressID instead of sourceID
''' and AccountID, and it adds UseName before UserID. Because the parameter lists differ in
''' position, a call written for one does not fit the other.
''' </summary>
<OperationContract()> Function address_update(ByVal AddressID As Integer, ByVal addLine1 As String, ByVal addLine2 As String, ByVal addline3 As String, ByVal postcode As String, ByVal country As String, ByVal telno As String, _
                                              ByVal email As String, ByVal FaxNo As String, ByVal contact As String, ByVal DefaultA As Boolean, ByVal TypeName As String, ByVal TypeID As Integer, ByVal CopyToAll As Boolean, ByVal UseName As Boolean, ByVal UserID As Integer, ByVal userS As String) As Boolean
<OperationContract()> Function address_load(ByVal sourceID As Integer, ByVal accID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function address_adrID(ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
''' <summary>
''' Takes an Enum1.AddressTypes member, a StatusID and isActive. All three are required by the
''' signature, so the client must send a value for each on every call.
''' </summary>
<OperationContract()> Function address_list(ByVal sourceID As Integer, ByVal adr As Enum1.AddressTypes, ByVal StatusID As Integer, ByVal isActive As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function address_updateDefault(ByVal sourceID As Integer, ByVal AccountID As Integer, ByVal AddressID As Integer, ByVal UserID As Integer, ByVal userS As String) As Boolean


''' <summary>
''' Template contents arrive as a TemplateData argument rather than a DataTable. The template type
''' is called TemplateTypeID here, TypeID in TransactionsTemplateDelete and TransactionsTemplateID,
''' and TemplateType in TransactionsTemplateIndex, each in a different position.
''' </summary>
<OperationContract()> Function TransactionsTemplateInsert(ByVal TemplateTypeID As Integer, ByVal dt As TemplateData, ByVal tempName As String, ByVal transID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function TransactionsTemplateLoad(ByVal TemplateTypeID As Integer, ByVal TransactionID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function TransactionsTemplateDelete(ByVal TransactionID As Integer, ByVal TypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function TransactionsTemplateIndex(ByVal TemplateType As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function TransactionsTemplateID(ByVal TypeID As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function TemplateUpdate(ByVal TransactionID As Integer, ByVal TemplateName As String, ByVal UserID As Integer, ByVal userS As String) As Integer

<OperationContract()> Function activitySummary(ByVal AccountID As Integer, ByVal ShippingWindow As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet

<OperationContract()> Function loadDetails(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function loadPrefixDetails(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

''' <summary>
''' Takes the whole set of company fields in one call, including a glData argument. Adding a field
''' means changing this signature and every client. ImagePathUpdate and BarcodeDefaultUpdate, by
''' contrast, touch single settings without resending the rest.
''' </summary>
<OperationContract()> Function cmpUpdate(ByVal AccountID As Integer, ByVal AccountName As String, ByVal RegistrationNo As String, _
                                         ByVal VatNo As String, ByVal gl As glData, ByVal ValMethodID As Integer, ByVal CatalogImagePath As String, ByVal Website As String, ByVal massUnit As String, ByVal InvoiceShip As Boolean, ByVal InvoiceRec As Boolean, ByVal BalBrackets As Integer, ByVal dimUnit As String, ByVal OrderPolicy As Integer, ByVal RecordZeroTax As Boolean, ByVal ImageDatabase As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function ImagePathUpdate(ByVal AccountID As Integer, ByVal CatalogImagePath As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function BarcodeDefaultUpdate(ByVal AccountID As Integer, ByVal defaultBarcode As String, ByVal defBarWidth As Decimal, ByVal UserID As Integer, ByVal userS As String) As Integer
''' <summary>
''' A Sub without IsOneWay still gets a WCF reply, so the caller blocks until the implementation
''' finishes, and a fault thrown on the server reaches the caller. The same holds for deleteLogo and
''' insertLogo.
''' </summary>
<OperationContract()> Sub updateCompanyDetailsQuotationText(ByVal AccountID As Integer, ByVal QuotationText1 As String, ByVal SalesInvoiceText As String, ByVal SalesInvoiceText2 As String, ByVal PurchaseOrderText As String, ByVal PurchaseOrderText2 As String, ByVal CatalogShippingText As String, ByVal UserID As Integer, ByVal userS As String)

''' <summary>
''' Unlike the other company operations, this takes no AccountID. The Integer it returns is the only
''' value the caller receives back.
''' </summary>
<OperationContract()> Function NewCompanyInsert(ByVal AccountName As String, ByVal RegionName As String, ByVal curSymb As String, ByVal curName As String, ByVal massUnit As String, ByVal PurchaseOrderText As String, ByVal PurchaseOrderText2 As String, ByVal SalesInvoiceText As String, ByVal SalesInvoiceText2 As String, ByVal dimUnit As String, _
   ByVal UserID As Integer, ByVal UserS As String) As Integer
<OperationContract()> Sub deleteLogo(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String)
<OperationContract()> Sub insertLogo(ByVal AccountID As Integer, ByVal imageData As imageData, ByVal UserID As Integer, ByVal userS As String)
''' <summary>
''' Returns the whole image as one byte array inside a single message. A large logo can exceed the
''' maximum received message size on the client binding, which is 65,536 bytes by default and is set
''' on the binding, not in this contract.
''' </summary>
<OperationContract()> Function loadLogo(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As Byte()
''' <summary>
''' StartNo is Int64, so start values above Integer's limit of 2,147,483,647 are accepted, for
''' example 3,000,000,000. Prefix, Suffix, Size and category travel alongside it in the same call.
''' </summary>
<OperationContract()> Function updateCountSettings(ByVal AccountID As Integer, ByVal Prefix As String, ByVal StartNo As Int64, ByVal Suffix As String, ByVal Size As Integer, ByVal category As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function documentSave(ByVal docName As String, ByVal filepath As String, ByVal SourceID As Integer, ByVal MachineName As String, ByVal Ledger As Integer, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String)
<OperationContract()> Function documentsLoad(ByVal gl As glData, ByVal SourceID As Integer, ByVal Ledger As Integer, ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

<OperationContract()> Function InventoryBranchUpdate(ByVal AccountID As Integer, ByVal AccountName As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal UserS As String) As Integer

<OperationContract()> Function InventoryBranchIndexLoad(ByVal UserID As Integer, ByVal userS As String) As DataTable

''' <summary>
''' The next order and invoice identifiers come back as String rather than Integer. Any prefix or
''' padding the implementation applies therefore reaches the client intact. soGetOrderID,
''' oeGetOrderID and sjGetInvID all share this shape.
''' </summary>
<OperationContract()> Function soGetOrderID(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As String
<OperationContract()> Function oeGetOrderID(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As String
<OperationContract()> Function sjGetInvID(ByVal AccountID As Integer, ByVal UserID As Integer, ByVal userS As String) As String
''' <summary>
''' LotNoGetNextSystem and SerialNoGetNextSystem have identical signatures. Each is keyed by
''' AccountID and switched by the getLastUsed flag, and each returns a String.
''' </summary>
<OperationContract()> Function LotNoGetNextSystem(ByVal AccountID As Integer, ByVal getLastUsed As Boolean, ByVal UserID As Integer, ByVal userS As String) As String
<OperationContract()> Function SerialNoGetNextSystem(ByVal AccountID As Integer, ByVal getLastUsed As Boolean, ByVal UserID As Integer, ByVal userS As String) As String

<OperationContract()> Function TaxLocationsAccountList(ByVal SourceID As Integer, ByVal LocationCodeID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function TaxCodesLoad(ByVal UserID As Integer, ByVal userS As String) As DataTable

''' <summary>
''' TaxRate is Decimal, so a value such as 17.5 or 0.175 arrives exactly, without the binary
''' rounding a Double would introduce. The requested action comes as an updateAction string, as in
''' TaxLocationUpdate.
''' </summary>
<OperationContract()> Function TaxCodeUpdate(ByVal TaxCodeID As Integer, ByVal TaxCode As String, ByVal TaxRate As Decimal, ByVal TaxDescription As String, ByVal TaxShipping As Boolean, ByVal accum As Boolean, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function TaxLocationUpdate(ByVal LocationCodeID As Integer, ByVal LocCode As String, ByVal LocationName As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function TaxLocationsLoad(ByVal UserID As Integer, ByVal userS As String) As DataTable
''' <summary>
''' Refers to a tax location and a tax code by id only, with an updateAction string.
''' ItemTaxCodesUpdate takes the same pair plus an ItemNumber.
''' </summary>
<OperationContract()> Function TaxLocationsTaxCodesUpdate(ByVal LocationCodeID As Integer, ByVal TaxCodeID As Integer, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function loadTaxLocationsCodes(ByVal filter As String, ByVal LocationCodeID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function ItemTaxCodesUpdate(ByVal ItemNumber As String, ByVal LocationCodeID As Integer, ByVal TaxCodeID As Integer, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function markTaxAsPaid(ByVal SourceID As Integer, ByVal LocationCodeID As Integer, ByVal TaxCodeID As Integer, ByVal isPaid As Boolean, ByVal gl As glData, ByVal UserID As Integer, ByVal userS As String) As Integer


<OperationContract()> Function getCurrencies(ByVal UserID As Integer, ByVal userS As String) As DataSet
''' <summary>
''' ConversionRate is Decimal here and in CurrencyUpdate. The new currency is described by region,
''' name and symbol, while CurrencyUpdate is keyed by CurrencyID.
''' </summary>
<OperationContract()> Function insertCurrency(ByVal RegionName As String, ByVal Currency As String, ByVal CurrencySymbol As String, ByVal BaseCurrency As Boolean, ByVal ConversionRate As Decimal, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function CurrencyUpdate(ByVal CurrencyID As Integer, ByVal CurSym As String, ByVal ConversionRate As Decimal, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function CurrencyForeignAgeingInvoicesGainLoss(ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function CurrencyForeignUnRealisedReport(ByVal Ledger As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function CurrencyUpdatesLog(ByVal CurrencyID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function CurrencyForeignAccountList(ByVal Ledger As Integer, ByVal CurrencyID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet
''' <summary>
''' Has no UserID parameter. The caller is described instead by domain, domain user, machine,
''' application and user name, with UserS in the slot other operations give to userS and LoginVerify
''' last.
''' </summary>
<OperationContract()> Function verifyUserName(ByVal DomainName As String, ByVal DomainUserName As String, ByVal MachineName As String, ByVal Application As String, ByVal UserName As String, ByVal UserS As String, ByVal LoginVerify As Boolean) As DataTable

''' <summary>
''' Carries two user ids. UserID names the user record, and UserIDSender fills the caller slot that
''' most operations give to UserID. UserUpdate and insertUserImage follow the same split.
''' </summary>
<OperationContract()> Function verifyUserID(ByVal UserID As Integer, ByVal includeImage As Boolean, ByVal UserIDSender As Integer, ByVal userS As String) As DataTable
''' <summary>
''' Needs no arguments, so a client can call it before it holds any UserID or userS.
''' </summary>
<OperationContract()> Function Connect() As DataTable

<OperationContract()> Function loadUserRoles(ByVal UserID As Integer, ByVal userS As String) As DataSet
<OperationContract()> Function loadUserIndex(ByVal UserID As Integer, ByVal userS As String) As DataTable
''' <summary>
''' DateStarted crosses the wire as a DateTime, so its Kind travels with it. A local time can be
''' read as a different instant by a server in another time zone.
''' </summary>
<OperationContract()> Function UserUpdate(ByVal UserID As Integer, ByVal UserName As String, ByVal UserPassword As String, ByVal FirstName As String, _
                                        ByVal LastName As String, ByVal RoleID As Integer, ByVal DateStarted As Date, ByVal updateAction As String, ByVal UserIDSender As Integer, ByVal userS As String) As Integer
<OperationContract()> Function insertUserImage(ByVal UserID As Integer, ByVal imageData As imageData, ByVal UserIDSender As Integer, ByVal userS As String) As Integer
<OperationContract()> Function loadRolesPermissions(ByVal filter As String, ByVal RoleID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataSet

<OperationContract()> Function PlantIndexLoad(ByVal rpt As Enum2.PlantTypes, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function PlantDelete(ByVal PlantID As Integer, ByVal UserID As Integer, ByVal userS As String)
''' <summary>
''' IsConsignmentStore is an Integer, not a Boolean, and sits where WarehouseRecordInsert has
''' ConsignmentCustomer. Otherwise the two share the same plant fields, with this one keyed by
''' PlantID.
''' </summary>
<OperationContract()> Function PlantDetailsUpdate(ByVal PlantID As Integer, ByVal PlantName As String, ByVal PlantLocation As String, _
                                                ByVal PlantTypeID As Integer, ByVal notes As String, ByVal labourrate As Decimal, ByVal plantexpensesrate As Decimal, _
                                                ByVal IsConsignmentStore As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

<OperationContract()> Function PlantDetailsload(ByVal PlantID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function PlantWorkCentresload(ByVal PlantID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function PlantLocationsLoad(ByVal BasicList As Boolean, ByVal WarehouseID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable
''' <summary>
''' Takes a whole DataTable from the client, which WCF can serialize only if its TableName is set.
''' ItemLocationsInsert receives its rows the same way.
''' </summary>
<OperationContract()> Function PlantEquipNewRecords(ByVal dt As DataTable, ByVal UserID As Integer, ByVal userS As String) As Integer
''' <summary>
''' Sends no UserID or userS. DateInstalled is a Date, so the time-zone point noted for UserUpdate
''' applies here, and netCost is Decimal.
''' </summary>
<OperationContract()> Function PlantEquipHdrUpdate(ByVal EquipID As Integer, ByVal TagNo As String, ByVal TagName As String, ByVal Manufacturer As String, _
                                                 ByVal Supplier As String, ByVal DateInstalled As Date, ByVal ElapsedHrs As Decimal, ByVal InputRange As String, ByVal OutputRange As String, _
                                                ByVal AdditionalDetails As String, ByVal EquipTypeID As Integer, ByVal Location As String, ByVal netCost As Decimal) As Integer
<OperationContract()> Function PlantEquipHdrDelete(ByVal EquipID As Integer, ByVal attribute As String, ByVal UserID As Integer, ByVal userS As String) As Integer
''' <summary>
''' Sends the image bytes with a separate fileSize Long, and nothing in the signature ties the two
''' together. The caller keeps them consistent, for example a 20,480-byte array sent with fileSize
''' 20480. Like PlantEquipHdrUpdate, this takes no UserID or userS.
''' </summary>
<OperationContract()> Function PlantEquipImageinsert(ByVal EquipID As Integer, ByVal EquipImage As Byte(), ByVal fileSize As Long, ByVal ImageID As String) As Integer
<OperationContract()> Function PlantEquipmentHdr(ByVal RecordID As Integer, ByVal AlternateRecordNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
''' <summary>
''' Takes both ParentCategoryID and CategoryID with an updateAction string.
''' PlantEquipCategoryStructure and PlantEquipIndexByCategory read the categories back by id.
''' </summary>
<OperationContract()> Function PlantEquipHdrCategoryUpdateAction(ByVal ParentCategoryID As Integer, ByVal CategoryID As Integer, ByVal Category As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function PlantEquipTagValidate(ByVal TagNo As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function PlantEquipSummaryload(ByVal attribute As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function PlantEquipCategoryStructure(ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function PlantEquipIndexByCategory(ByVal CategoryID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

''' <summary>
''' Takes Enum2.UpdateAction as updateType, not an updateAction string, so the enum member-name rule
''' noted for uomUpdate applies here.
''' </summary>
<OperationContract()> Function ItemLocationUpdate(ByVal LocationID As Integer, ByVal LocationName As String, ByVal LocationTypeID As Integer, ByVal updateType As Enum2.UpdateAction, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function ItemLocationDefaultUpdate(ByVal ItemNumber As String, ByVal LocationID As Integer, ByVal defaultLoc As Boolean, ByVal UserID As Integer, ByVal userS As String) As Integer
<OperationContract()> Function ItemDefaultLocationLoad(ByVal ItemNumber As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function ItemLocationVerify(ByVal ItemNumber As String, ByVal Location As String, ByVal WarehouseID As Integer, ByVal AlternateUseLocationID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

<OperationContract()> Function ItemLocationsMissing(ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function ItemLocationsInsert(ByVal dt As DataTable, ByVal Reference As String, ByVal UserID As Integer, ByVal userS As String) As Boolean
<OperationContract()> Function ItemLocationReOrderUpdate(ByVal LocationID As Integer, ByVal ReOrderLevel As Integer, ByVal ReOrderQty As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

<OperationContract()> Function WarehouseRecordInsert(ByVal PlantName As String, ByVal PlantLocation As String, _
                                                   ByVal PlantTypeID As Integer, ByVal notes As String, ByVal labourrate As Decimal, ByVal plantexpensesrate As Decimal, _
                                                   ByVal ConsignmentCustomer As Integer, ByVal UserID As Integer, ByVal userS As String) As Integer

''' <summary>
''' The report kind is chosen by an Enum1.StockReport member here. StockCountRpt and
''' StockLocationsRptForTransfer take a plain ReportType Integer instead, so only this call is
''' checked against enum members.
''' </summary>
<OperationContract()> Function StockLocationsRpt(ByVal ItemNo As String, ByVal rpt As Enum1.StockReport, ByVal FilterID As Integer, ByVal stockedLocationsOnly As Boolean, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function StockCountRpt(ByVal ReportType As Integer, ByVal FilterID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

''' <summary>
''' Takes a glData argument first, ahead of the item and report filters, unlike StockLocationsRpt.
''' </summary>
<OperationContract()> Function StockLocationsRptForTransfer(ByVal itd As glData, ByVal ItemNo As String, ByVal ReportType As Integer, ByVal FilterID As Integer, ByVal UserID As Integer, ByVal userS As String) As DataTable

<OperationContract()> Function getBalanceOnly(ByVal indexKey As String, ByVal ledger As Integer, ByVal AlternateUserNameSearch As String, ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function CustomLabelsLoad(ByVal UserID As Integer, ByVal userS As String) As DataTable
<OperationContract()> Function CustomLabelsLoadUpdate(ByVal RecordID As Integer, ByVal CustomLabel As String, ByVal updateAction As String, ByVal UserID As Integer, ByVal userS As String) As Integer


''' <summary>
''' None of these DB operations take user parameters. DBname and DBInstance take no arguments, while
''' the others each receive one string and return one string.
''' </summary>
<OperationContract()> Function DBname() As String
<OperationContract()> Function DBInstance() As String
<OperationContract()> Function DBServiceName(ByVal serviceName As String) As String
<OperationContract()> Function DBType(ByVal type As String) As String
<OperationContract()> Function DBconnString(ByVal filepath As String) As String
<OperationContract()> Function DBSQLServerName(ByVal serverName As String) As String


End Interface
