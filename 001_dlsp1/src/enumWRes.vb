''' <summary>
''' Status codes that oeDB returns in place of a record count or ID. Each lies between 1 and 98,
''' within the band below 99 that the client reads as a failure; 99 means success.
''' </summary>
Public Enum enumWRes As Integer
    NoDebtorAccount = 1
    InvalidUserCredentials = 2
    JrReferenceNotFound = 3
    NoUnPaidBankPayments = 4
    JournalPostFailure = 5
    ReinstateError = 11
    InsertFailure = 12
End Enum

''' <summary>
''' The ledger argument of curDB.getAccountCurrencyConversionRate: 3 reads the customer accounts
''' (sl_acc).
''' </summary>
Public Enum enum_cust_accs As Integer
    SalesLedger = 3
End Enum
