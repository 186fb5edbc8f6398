''' <summary>
''' The report and address enums. The client reaches them as ReportEnums, which inherits this class,
''' so both names give the same types.
''' </summary>
Public Class Enum1
    ''' <summary>
    ''' Passed as the rpt argument of ISales.QuotationHdrs. Every member has an explicit value, so
    ''' inserting or reordering members never shifts the numbers already in use.
    ''' </summary>
    Public Enum Quotations
        ProspectiveHdr = 1 'quotations still not linked to transaction headers, but are prospective quotes in the pipeline
        ProspectiveHdrsDateInterval = 2
        CurrentHdrsDateIntervalAllAccounts = 3
        CurrentHdrsSelectedAccount = 4
        TemplateHdrs = 5
        TemplateHdr = 6
        CurrentHdr = 7
        ' The names the quotation screens use. Lists: ProspectiveQuotations, CurrentCustomerQuotations
        ' and Templates open index lists; ByAccountID lists one account's quotations. Single headers
        ' (QuotationNcEditPage loads one QuoID): euro_pro_new, current, template. QuoteID opens an
        ' account's quotation in the current mode.
        euro_pro_new = ProspectiveHdr
        ProspectiveQuotations = ProspectiveHdrsDateInterval
        CurrentCustomerQuotations = CurrentHdrsDateIntervalAllAccounts
        ByAccountID = CurrentHdrsSelectedAccount
        Templates = TemplateHdrs
        Template = TemplateHdr
        current = CurrentHdr
        QuoteID = CurrentHdr
    End Enum

    Public Enum Source
        Company = 1
        Supplier = 2
        Customer = 3
        ' statements.vb: the PL ledger is the supplier source, SL the customer source.
        Purchases = Supplier
        Sales = Customer
    End Enum

    ''' <summary>
    ''' The Source values under the names the address screens use for EntityType and the sourceID
    ''' of address_load and address_insert. Acc is the customer account a quotation belongs to.
    ''' </summary>
    Public Enum AddressEntities
        Company = Source.Company
        Supplier = Source.Supplier
        Customer = Source.Customer
        Acc = Source.Customer
    End Enum

    Public Enum AddressEntity
        Customer = Source.Customer
    End Enum

    Public Enum InventoryLists
        AverageInventoryValue = 1
        ItemsWithStock = 2
        ItemsDiscontinued = 3
        NonStockItems = 4
        NonStockDiscontinuedItems = 5
        BarCodeNos = 6
        ZeroActivitySalesPurchasing = 7
        ZeroActivitySales = 8
        LotNoRequired = 9
        SerialNoRequired = 10
        DateCreated = 11
        ' The new-items list of the date-created report (ReportKind.InventoryRecordDateCreated).
        InventoryLogDateCreated = DateCreated
    End Enum

    ''' <summary>
    ''' ItemSearch and LocationSearch sit outside the 1 to 14 run, and 2 is unused. A new member
    ''' needs a value distinct from 199 and 19909 as well as from the run.
    ''' </summary>
    Public Enum StockReport
        ItemSearch = 199
        LocationSearch = 19909
        ItemNo = 1
        ItemNo_Detailed_OnPick = 3
        WhConsignment = 4
        Wh_Stock = 5
        Wh_AllWarehouses = 6
        Wh_ExtWarehouse = 7
        CategoryID = 8
        BoMID = 9
        BrandID = 10
        SizeID = 11
        ColourID = 12
        MaterialID = 13
        LotNos = 14
        ' The names the stock screens use, read from the columns and filter lists each one needs.
        ' Item details and the find-location dialog list one item's locations with Reserved and
        ' PickList; the locations dialog searches by location text, and a batch adds rows of an
        ' item search, whose columns match the filtered reports.
        ItemLocations = ItemNo_Detailed_OnPick
        LocationStock = ItemNo_Detailed_OnPick
        StoreLocations = LocationSearch
        RI_ItemIndex = ItemSearch
        WarehouseFilter = WhConsignment
        ' Batch debit/credit and stock-take filters: own warehouses (with an "all" row), one plant
        ' of another type (no "all" row), then category, BOM level, brand, size, colour, material.
        RB_Branch = Wh_Stock
        RPT_Stock_Levels_By_Category = Wh_Stock
        RD_AllPickLocations = Wh_ExtWarehouse
        RPT_Stock_Locations_By_Plant = Wh_ExtWarehouse
        RC_Category = CategoryID
        RPT_Stock_Locations_By_Category = CategoryID
        RE_BOMLevel = BoMID
        RPT_Stock_Locations_By_BOM = BoMID
        RF_Brand = BrandID
        RPT_Stock_Locations_By_brand = BrandID
        RG_Design = SizeID
        RPT_Stock_Locations_By_Size = SizeID
        RH_Color = ColourID
        RPT_Stock_locations_By_Color = ColourID
        Ri_Material = MaterialID
        RPT_Stock_locations_By_Material = MaterialID
        RPT_Stock_locations_By_LotNo = LotNos
    End Enum

    Public Enum RptCombo3
        SalesGrossProfit = 1
        StandardCosts = 2
        MasterScheduleCompletedOrders = 3
        ShipmentsAllLocations = 4
        PurchasingReceivedAllLocations = 5
        InventoryTransactionsLineDetail = 6
        InventoryTransactionsItemFilter = 7
        ' The names of ReportComboPage's branches (its titles and filter lists) and of the menus that
        ' open it. InventoryTransactions is the shipments-by-location report there.
        Sales = SalesGrossProfit
        DirectCosts = SalesGrossProfit
        Production = StandardCosts
        MasterSchedule = MasterScheduleCompletedOrders
        TrackingCodes = MasterScheduleCompletedOrders
        InventoryTransactions = ShipmentsAllLocations
        LocationsWithItemCounts = ShipmentsAllLocations
        Purchases = PurchasingReceivedAllLocations
        PurchasingOpenPOLocationAnalysis = PurchasingReceivedAllLocations
        InventoryItemTransactions = InventoryTransactionsLineDetail
        InventoryTransactionsItemDetail = InventoryTransactionsItemFilter
        cmbInventory3 = InventoryTransactionsItemFilter
        stockorders = InventoryTransactionsItemFilter
        transactions_by_Item = InventoryTransactionsItemFilter
    End Enum

    Public Enum ChartMainCategories
        Sales = 1
        Quotations = 2
        Accounts = 3
        MasterSchedule = 4
        Production = 5
        BankTransactions = 6
        SalesAgeingAll = 7
        PurchaseAgeingAll = 8
        ' The names of TrendChartPage's branches (by title) and of the links that open it.
        SalesCharts = Sales
        reportExecutiveDashboards = Sales
        QuotationCharts = Quotations
        AccountsCharts = Accounts
        Journals = Accounts
        ProductionCharts = MasterSchedule
        OpsCharts = Production
        AccountsBank = BankTransactions
        JournalCharts = BankTransactions
        salesageing = SalesAgeingAll
        purchaseageing = PurchaseAgeingAll
    End Enum

    ''' <summary>
    ''' The reports of ReportPage (rpt_page1). Each value has one loader there; the other names are
    ''' its branch names and the menus that open it.
    ''' </summary>
    Public Enum ReportKind
        AccountsBadDebts = 1
        AccountsInvoicePaymentsAllTypes = 2
        DocumentsLog = 3
        InventoryLotNos = 4
        InventorySerialNos = 5
        MASDeletedOrders = 6
        PurchaseLineDeliveries = 7
        ProductionLinesCompleted = 8
        ProductionRejects = 9
        ReturnsDebitStockItems = 10
        ReturnsCreditStockItems = 11
        SalesConsignmentTransactions = 12
        SalesNewOrderLines = 13
        SalesOrderLinesShipped = 14
        InventoryRecordDateCreated = 15
        BadDebt = AccountsBadDebts
        invoices_bad_debts = AccountsBadDebts
        AccountPaymentsAllTypes = AccountsInvoicePaymentsAllTypes
        payment_notices = AccountsInvoicePaymentsAllTypes
        invoices_paid = AccountsInvoicePaymentsAllTypes
        Sched_Rcpt_Pymt_Mth = AccountsInvoicePaymentsAllTypes
        ' The documents log; the page's key picks the document source.
        documents = DocumentsLog
        deliveryNote = DocumentsLog
        Orders = DocumentsLog
        Shipments = DocumentsLog
        invoices_delivery = DocumentsLog
        DocumentsByAttribute = DocumentsLog
        rptInventoryOperativeDocuments = DocumentsLog
        ProductionLineFailuresWithReasons = InventoryLotNos
        LotNumbers = InventoryLotNos
        inv_list_lot_numbers = InventoryLotNos
        ConsignmentWarehouseTransactions = InventorySerialNos
        SerialNumbers = InventorySerialNos
        serial_activity = InventorySerialNos
        ProductionDeletedOrders = MASDeletedOrders
        PurchasingTotals = PurchaseLineDeliveries
        purchases = PurchaseLineDeliveries
        purchaseHistory = PurchaseLineDeliveries
        DeliveryTimeJobOrderOrdersCompleted = ProductionLinesCompleted
        PurchasingTotalsInBaseCurrency = ReturnsDebitStockItems
        purchasesReturns = ReturnsDebitStockItems
        returns = ReturnsDebitStockItems
        itemMovement = ReturnsDebitStockItems
        CustomerTotalsInBaseCurrency = ReturnsCreditStockItems
        returns_notes = ReturnsCreditStockItems
        rptCustomerReturns = ReturnsCreditStockItems
        item_unissued = ReturnsCreditStockItems
        SalesLinesCompleted = SalesConsignmentTransactions
        WarehouseTransactions = SalesConsignmentTransactions
        SalesTotalsAllCurrencies = SalesNewOrderLines
        SalesNewJobs = SalesNewOrderLines
        SalesTotalInBaseCurrency = SalesOrderLinesShipped
        SalesJobsShipped = SalesOrderLinesShipped
        itemHistoryU = SalesOrderLinesShipped
        ItemsCreatedDaily = InventoryRecordDateCreated
    End Enum

    ''' <summary>
    ''' The reports of SalesReportPage (rpt_page2).
    ''' </summary>
    Public Enum ReportType2
        Shipments = 1
        ShippingPerformance = 2
        shipments_consignment_ship_methods = Shipments
        ShippingDocs = Shipments
        SalesShipments = Shipments
        items_shipped_sales_order_types = ShippingPerformance
        SalesPerformance = ShippingPerformance
    End Enum

    Public Enum RptNoDates
        TaxLocations = 1
        CompanyUserNames = 2
        CompanyAssets = 3
        OrphanAssemblyChildOrders = 4
        RawMaterialRequirements = 5
        InventoryItemReservedList = 6
        InventoryItemPickList = 7
        ItemListforMaterialCode = 8
        ItemListforBillOfMaterialLevel = 9
        ItemListforBrandCode = 10
        ItemListforSizeCode = 11
        ItemListforColourCode = 12
        ItemListforSKUCode = 13
        GeneralLedgerChartofAccounts = 14
        InvoicePayments = 15
        ItemImageFilNames = 16
        CurrencyUpdates = 17
        ForeignCurrencyAccounts = 18
        TaxLocationAccountList = 19
        ' The names of RptNoDatesPage's branches (by title) and of the links that open it.
        LocationsList = TaxLocations
        UsersList = CompanyUserNames
        CurrentUsersIndexPage = CompanyUserNames
        CompanyAssetsList = CompanyAssets
        RptEquipList = CompanyAssets
        OrphanProdOrders = OrphanAssemblyChildOrders
        RawMaterialDemand = RawMaterialRequirements
        CurrentBackOrdersReserved = InventoryItemReservedList
        item_reserve_remove = InventoryItemReservedList
        CurrentOrdersPickList = InventoryItemPickList
        item_pick_records = InventoryItemPickList
        CurrentStockBordMatList = ItemListforMaterialCode
        MaterialName = ItemListforMaterialCode
        CurrentStockBordBillList = ItemListforBillOfMaterialLevel
        CurrentStockBordBrandsList = ItemListforBrandCode
        BrandCode = ItemListforBrandCode
        CurrentStockBordSizesList = ItemListforSizeCode
        SizeCode = ItemListforSizeCode
        CurrentStockBordTexturesList = ItemListforColourCode
        pgInventoryUsageColours = ItemListforColourCode
        CurrentStockBordUnitMList = ItemListforSKUCode
        rptItemsUsedUom = ItemListforSKUCode
        ChartOfAccounts = GeneralLedgerChartofAccounts
        GettlAcctc = GeneralLedgerChartofAccounts
        RptPurInvoicePayments = InvoicePayments
        CustomerInvoicePayments = InvoicePayments
        ProductImageFileLinks = ItemImageFilNames
        rptCatalogImages = ItemImageFilNames
        CurrencyForeignList = CurrencyUpdates
        ForeignTaxLocAccts = ForeignCurrencyAccounts
        CurrencyLedgers = ForeignCurrencyAccounts
        TaxLocAccts = TaxLocationAccountList
        TaxSupplierAccounts = TaxLocationAccountList
    End Enum

    Public Enum BankReports
        PaymentsFromCustomers = 1
        PaymentsToSuppliers = 2
        OtherIncomeAndDeposits = 3
        OtherExpenses = 4
        AllPaymentsInExludeTransfers = 5
        AllPaymentsOutExludeTransfers = 6
        AllTransactionsExludeTransfers = 7
        ' The bank report screen's filters, in the order of its list; its totals show paid in only
        ' for 1, 3 and 5, paid out only for 2, 4 and 6.
        AllBankTransactions = PaymentsFromCustomers
        CreditCardsTransactions = PaymentsToSuppliers
        IncomeBankTransactions = OtherIncomeAndDeposits
        RecoupableCardPayments = OtherExpenses
        BankTransfers = AllPaymentsInExludeTransfers
        GeneralExpensesBankTransactions = AllPaymentsOutExludeTransfers
        UnknownBankTransactions = AllTransactionsExludeTransfers
    End Enum

    Public Enum AddressTypes
        Invoice = 1
        Purchasing = 2
        Sales = 3
        Shipping = 4
        ' The names the address screens use. Addresses.Type labels 1 "Accounts"; the account page
        ' numbers Contact, Purchaser, SalesRep and Ship 1 to 4; the address list maps its list
        ' positions to Contacts, Delivery, Payment and Swift, and the address dialog TypeIDs 1 to 4
        ' to Invoice_InV, Ship_Carrier, Delivery_Carrier and Ship_Ship.
        Accounts = Invoice
        Contact = Invoice
        Contacts = Invoice
        Invoice_InV = Invoice
        InvoiceAddress = Invoice
        InvoiceTo = Invoice
        InvoiceToAddress = Invoice
        Invoice_Address = Invoice
        BillingAddress = Invoice
        SOEInvoice = Invoice
        AccountAddresses = Invoice
        CompanyInvoices = Invoice
        Company_Accounting = Invoice
        VirtualAddress = Invoice
        Address_Statement = Invoice
        General = Invoice
        Primary = Invoice
        eMail = Invoice
        SupplierAddress = Invoice
        AddressAccount = Invoice
        Purchaser = Purchasing
        PurchasingPerson = Purchasing
        PurchasingAddress = Purchasing
        CustomerPurchasing = Purchasing
        purchase_to = Purchasing
        DefaultCompany = Purchasing
        Delivery = Purchasing
        Ship_Carrier = Purchasing
        SalesRep = Sales
        SalesPerson = Sales
        SOEOrder = Sales
        Purchases = Sales
        Payment = Sales
        Delivery_Carrier = Sales
        Ship = Shipping
        ShippingAddress = Shipping
        Shipping_Address = Shipping
        ShipToAddress = Shipping
        Ship_Ship = Shipping
        Swift = Shipping
        dispatch = Shipping
        company = Shipping
        CompanyDispatch = Shipping
        SOEDocument = Shipping
        Address = Shipping
    End Enum
    Public Enum journalName
        Sales = 1
        Purchasing = 2
        DebitNotes = 3      'supplier returns
        CreditNotes = 4     'customer returns
        BankPrePayments = 5 'Bank Prepayments
        SalesVouchers = 6
        SalesDiscounts = 7
        Sales_Ledger = Sales
        jrSalesJr = Sales
        tmx = Sales
        SalesReturn = Sales
        Purchases = Purchasing
        jrPurchaseJr = Purchasing
        tpi = Purchasing
        PurchaseReturn = Purchasing
        Debit_Note = DebitNotes
        tpe = DebitNotes
        Credit_Note = CreditNotes
        tde = CreditNotes
        PrePayments = BankPrePayments
    End Enum

    ''' <summary>
    ''' filterID of VoucherJournalLoad, beside the plain 0, 1 and 5 it also takes. AnyCustomer, the
    ''' 4 the posting dialogs send, lists every unposted usage.
    ''' </summary>
    Public Enum jrSummaryFilter
        DateRange = 2
        Unposted = 3
        AnyCustomer = 4
    End Enum

    ''' <summary>
    ''' oe_quo.SourceID: QuotationCurrentInsert writes 1, QuotationNCInsert 2.
    ''' </summary>
    Public Enum QuotationSourceID
        CurrentCATID = 1
        Prospective = 2
    End Enum

    ''' <summary>
    ''' None and active are quotation StatusIDs (QuotationNCInsert writes 1 for a new one).
    ''' DeletedfromQuote is the Delete value 99 that QuotationStatusUpdate also gets from the
    ''' account page to delete a quotation; Updated only records the contact.
    ''' </summary>
    Public Enum statuses
        None = 0
        active = 1
        Updated = 2
        DeletedfromQuote = 99
    End Enum

    ''' <summary>
    ''' StatusID of purchase lines once their order has been printed for the supplier.
    ''' </summary>
    Public Enum QuotationStatus
        WaitingSupplier = 2
    End Enum

    ''' <summary>
    ''' DisplayMode of InvoiceCopyPage: 0 shows the invoice without the bad-debt posting tools.
    ''' </summary>
    Public Enum Tran_Side
        invoiceLinesoordersS1 = 0
    End Enum

End Class

Public Class ReportEnums
    Inherits Enum1
End Class

''' <summary>
''' Both this class and Enum1 are imported by ISales, so a type name defined in both would make
''' unqualified uses ambiguous. The client reaches these types as DocumentEnums, which inherits
''' this class.
''' </summary>
Partial Public Class Enum2
    Public Enum SalesOrderTypes
        SalesOrder = 1
        Distribution = 2
        Warranty = 3
        Service = 4
        ''' <summary>
        ''' WarehouseSales is 5 here but -99 in NonStockLocations, so the two members cannot stand
        ''' in for each other as integers.
        ''' </summary>
        WarehouseSales = 5
        ' Line order types: AccountBalancePage gives stock items 1 and non-stock items 4, and
        ' reserved lines under header type 5.
        Stock = SalesOrder
        BackOrder = Service
        Reserved = WarehouseSales
    End Enum

    Public Enum InventoryTypes
        INV = 1
        QA = 2
        HLD = 3
        EXT = 4
    End Enum

    ''' <summary>
    ''' LocationTypeID of a new stock location: receiving and transfer take type 1 for reserved stock.
    ''' </summary>
    Public Enum LocationType
        Reserve = InventoryTypes.INV
    End Enum
    Public Enum UOMType
        Inventory = 1
        Purchasing = 2
        Sales = 3
        ' The unit page's tabs: stock units are TypeID 1, pack units TypeID 2.
        SKU = Inventory
        PC = Purchasing
    End Enum

    ''' <summary>
    ''' All values are below zero, so they never overlap a zero or positive location number.
    ''' </summary>
    Public Enum NonStockLocations
        NonStock = -1
        DropShipped = -2
        DirectIssue = -3
        StockIssue = -4
        WarehouseSales = -99
        ' StockProductionIssue's callers: the production pick is a stock issue, the order line
        ' issue a warehouse sale (the transaction type each sends beside it).
        ProductionPickItems = StockIssue
        ProductionStock = WarehouseSales
    End Enum

    ''' <summary>
    ''' The ISales update operations take updateAction as a String, not as this enum, so nothing in
    ''' the contract ties them to these three values.
    ''' </summary>
    Public Enum UpdateAction
        Insert = 1
        Update = 2
        Delete = 3
        Add = Insert
        edit = Update
    End Enum

    Public Enum PlantTypes
        Warehouse = 1
        Production = 2
        ConsignmentWarehouse = 3
        AllPlantTypes = 4
        ' loadPlantIndex lists TypeID 1, 2 or 3, and every plant for any other value. The screens
        ' take 1 for own warehouses and 3 for external ones; a batch's pick-location list and its
        ' warehouse lookup take every plant. The four cache keys AttributeCache clears are the four
        ' values.
        Inventory = Warehouse
        OwnCompany = Warehouse
        Storage = Warehouse
        WH_Warehouse = Warehouse
        Branch = Warehouse
        Department = Production
        Supplier = ConsignmentWarehouse
        External = ConsignmentWarehouse
        Subsidiary = ConsignmentWarehouse
        Section = AllPlantTypes
        WH_PickLocation = AllPlantTypes
        WH_Picking_Location_Warehouse = AllPlantTypes
    End Enum

    ''' <summary>
    ''' Passed as the cat argument of ISales.QuotationAddToDoc.
    ''' </summary>
    Public Enum CatalogDisplay
        ItemsOnly = 1
        CatalogText = 2
        CatalogSpec = 3
        ' Every document screen lists three levels: the lines alone (sent to no service), the
        ' catalog text, and the catalog text with the specification table.
        AsText = ItemsOnly
        PipeLine = ItemsOnly
        Items = ItemsOnly
        None = ItemsOnly
        NoItemDescriptionNoCatalog = ItemsOnly
        AsIs = CatalogText
        Pending = CatalogText
        Services = CatalogText
        ShowImage = CatalogText
        ItemDescriptionNoCatalog = CatalogText
        AsItemSpecification = CatalogSpec
        Confirmed = CatalogSpec
        Stages = CatalogSpec
        ShowImageandSpec = CatalogSpec
        ItemDescriptionCatalog = CatalogSpec
    End Enum
End Class

Public Class DocumentEnums
    Inherits Enum2
End Class
