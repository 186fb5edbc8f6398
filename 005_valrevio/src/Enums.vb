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

''' <summary>
''' The OrderSourceID of a production line (pro_cur). 100 is a stock order; 200 and 201 are back
''' orders for a customer, 201 one that ships direct. A line fully reserved from stock is issued:
''' a back order's stock can ship, a stock order's is issued directly.
''' </summary>
Public Enum OrderSource As Integer
    StockOrder = 100
    DirectIssue = 100
    StockIssue = 200
    DirectBackOrder = 201
End Enum

''' <summary>
''' Line statuses the screens compare StatusID with. 35 is set by the pick operation.
''' </summary>
Public Enum Status As Integer
    Picked = 35
End Enum

''' <summary>
''' How ProdItemOrderPage finds its line: by job (JobNoID), with no work order given.
''' </summary>
Public Enum CriteriaOrderLines As Integer
    Job = 0
End Enum

''' <summary>
''' Results of the service's posting operations: 1 means the user could not be validated.
''' </summary>
Public Enum glTrnFlags As Integer
    UserError = 1
End Enum

''' <summary>
''' Results of receiveOrderLines: 34 when a line's serial number could not be recorded.
''' </summary>
Public Enum returnTypes As Integer
    NoSerialNumber = 34
End Enum
