''' <summary>
''' Starting at 1 leaves 0, an unset value, naming no report.
''' </summary>
Public Enum SupplierReports As Integer
    DailyOrderActivity = 1
    DailySuppliersAdded = 2
    ActivitySummary = 3
    Invoices = 4
End Enum

''' <summary>
''' Here too 0 names no section.
''' </summary>
Public Enum UserManual As Integer
    HomePage = 1
    BankIndex = 2
    AccountsIndex = 3
    PurchasingIndex = 4
    SalesIndex = 5
    CompanyIndex = 6
    InventoryIndex = 7
    NewRecordsIndex = 8
    SystemIndex = 9
    TaxAdministrationIndex = 10
End Enum
