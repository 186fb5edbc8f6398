Namespace Enum1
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
    End Enum

    Public Enum Source
        Company = 1
        Supplier = 2
        Customer = 3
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
    End Enum

    Public Enum RptCombo3
        SalesGrossProfit = 1
        StandardCosts = 2
        MasterScheduleCompletedOrders = 3
        ShipmentsAllLocations = 4
        PurchasingReceivedAllLocations = 5
        InventoryTransactions = 6
        InventoryTransactionsItemFilter = 7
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
    End Enum

    Public Enum Rpt1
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
    End Enum

    Public Enum Rpt2
        Shipments = 1
        ShippingPerformance = 2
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
    End Enum

    Public Enum BankReports
        PaymentsFromCustomers = 1
        PaymentsToSuppliers = 2
        OtherIncomeAndDeposits = 3
        OtherExpenses = 4
        AllPaymentsInExludeTransfers = 5
        AllPaymentsOutExludeTransfers = 6
        AllTransactionsExludeTransfers = 7
    End Enum

    Public Enum AddressTypes
        Invoice = 1
        Purchasing = 2
        Sales = 3
        Shipping = 4
    End Enum
    Public Enum journalName
        Sales = 1
        Purchasing = 2
        DebitNotes = 3      'supplier returns
        CreditNotes = 4     'customer returns
        BankPrePayments = 5 'Bank Prepayments
        SalesVouchers = 6
        SalesDiscounts = 7
    End Enum

End Namespace

Namespace Enum2
    ''' <summary>
    ''' Both this namespace and Enum1 are imported by ISales, so a type name defined in both would
    ''' make unqualified uses ambiguous.
    ''' </summary>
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
    End Enum

    Public Enum InventoryTypes
        INV = 1
        QA = 2
        HLD = 3
        EXT = 4
    End Enum
    Public Enum UOMType
        Inventory = 1
        Purchasing = 2
        Sales = 3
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
    End Enum

    ''' <summary>
    ''' The ISales update operations take updateAction as a String, not as this enum, so nothing in
    ''' the contract ties them to these three values.
    ''' </summary>
    Public Enum UpdateAction
        Insert = 1
        Update = 2
        Delete = 3
    End Enum

    Public Enum PlantTypes
        Warehouse = 1
        Production = 2
        ConsignmentWarehouse = 3
        AllPlantTypes = 4
    End Enum

    ''' <summary>
    ''' Passed as the cat argument of ISales.QuotationAddToDoc.
    ''' </summary>
    Public Enum CatalogDisplay
        ItemsOnly = 1
        CatalogText = 2
        CatalogSpec = 3
    End Enum
End Namespace
