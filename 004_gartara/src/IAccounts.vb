' Declares a WCF service contract for general-ledger reports, account lookups and account or
' settings maintenance, with no implementation of its own. Every operation ends with the same
' UserID and userS pair, and many report operations take a glData value carrying a fromDate and
' tillDate range. Read operations hand back a DataSet, a DataTable or a single Decimal, while the
' update operations return Integer. Callers therefore receive plain ADO.NET containers whose table
' and column layout the contract itself does not fix.
Imports System.ServiceModel
Imports System.Data

Imports gartara.Enum1



''' <summary>
''' ServiceContract exposes the interface as a WCF endpoint contract. DataContractFormat makes WCF
''' serialize parameters and results with the DataContractSerializer instead of the XmlSerializer.
''' </summary>
<ServiceContract()>
<DataContractFormat()>
Public Interface IAccounts


    ''' <summary>
    ''' activitySummary3, activitySummaryPL and activitySummarySL share the same three parameters
    ''' and DataSet result, so the caller picks the variant by operation name rather than by an
    ''' argument.
    ''' </summary>
    <OperationContract()>
    Function activitySummary3(
                                      ByVal AccountID As Integer,
                                      ByVal UserID As Integer,
                                      ByVal userS As String) As DataSet

    <OperationContract()>
    Function loadglRpt2Yr(ByVal gl As gartara.serviceDataContracts.glData,
                                 ByVal TypeID As Integer,
                                 ByVal UserID As Integer,
                                 ByVal userS As String) As DataSet


    ''' <summary>
    ''' OptionalAccountID is a plain Integer, not Nullable, so a caller cannot send Nothing and must
    ''' pass some integer even when no account applies. rptType is a String here, whereas
    ''' sjloadOSAccounts takes its rptType as Integer.
    ''' </summary>
    <OperationContract()>
    Function jrTrendsload(ByVal gl As gartara.serviceDataContracts.glData,
                            ByVal rptType As String,
                            ByVal OptionalAccountID As Integer,
                            ByVal isWeek As Boolean,
                            ByVal UserID As Integer,
                            ByVal userS As String) As DataTable

    ''' <summary>
    ''' bankTrendsload and rptBankCreditCardTransactions both take a BankReports filter ahead of the
    ''' date range; the first returns a DataTable and the second a DataSet.
    ''' </summary>
    <OperationContract()>
    Function bankTrendsload(ByVal filter As BankReports,
                            ByVal gl As gartara.serviceDataContracts.glData,
                            ByVal isWeek As Boolean,
                            ByVal UserID As Integer,
                            ByVal userS As String) As DataTable


    <OperationContract()>
    Function rptBankCreditCardTransactions(ByVal filter As BankReports,
            ByVal gl As gartara.serviceDataContracts.glData,
            ByVal UserID As Integer,
            ByVal userS As String) As DataSet

    <OperationContract()>
    Function rptBD(ByVal gl As gartara.serviceDataContracts.glData,
                    ByVal UserID As Integer,
                    ByVal userS As String) As DataSet

    <OperationContract()>
    Function glStatus(ByVal AccountID As Integer,
                        ByVal TypeID As Integer,
                       ByVal gl As gartara.serviceDataContracts.glData,
                        ByVal UserID As Integer,
                        ByVal userS As String) As DataSet

    <OperationContract()>
    Function glEOYSheet(ByVal rptType As String,
                                ByVal gl As gartara.serviceDataContracts.glData,
                                ByVal UserID As Integer,
                                ByVal userS As String) As DataSet

    <OperationContract()>
    Function trialBalSheetLedgerPost1(ByVal UserID As Integer,
                                ByVal userS As String) As DataSet

    <OperationContract()>
    Function tradingPreview(ByVal UserID As Integer,
                            ByVal userS As String) As DataSet

    ''' <summary>
    ''' InputOut is a plain Integer, so the contract itself does not limit it to any fixed set of
    ''' values.
    ''' </summary>
    <OperationContract()>
    Function rptTxDetail(ByVal gl As gartara.serviceDataContracts.glData, ByVal InputOut As Integer,
                            ByVal UserID As Integer,
                            ByVal userS As String) As DataTable

    <OperationContract()>
    Function rpTaxLocationsSummary(ByVal gl As gartara.serviceDataContracts.glData,
                              ByVal SourceID As Integer,
                              ByVal ledger As Integer,
                            ByVal UserID As Integer,
                              ByVal userS As String) As DataTable

    <OperationContract()>
    Function activitySummaryPL(ByVal AccountID As Integer,
                                      ByVal UserID As Integer,
                                      ByVal userS As String) As DataSet


    <OperationContract()>
    Function activitySummarySL(ByVal AccountID As Integer,
                                      ByVal UserID As Integer,
                                      ByVal userS As String) As DataSet

    ''' <summary>
    ''' Unlike the other reads, this returns a single Decimal. ledger is a String here but an
    ''' Integer in rpTaxLocationsSummary, so each operation's declared type has to be matched.
    ''' </summary>
    <OperationContract()>
    Function loadPreviousBalance(
                                     ByVal ledger As String,
                                     ByVal fromDate As DateTime,
                                      ByVal AccountID As Integer,
                                    ByVal UserID As Integer,
                                     ByVal userS As String) As Decimal

    ''' <summary>
    ''' Takes an updateAction string alongside the values, a pattern glAccountUpdate repeats, so a
    ''' misspelt action string is not caught by the contract at compile time.
    ''' </summary>
    <OperationContract()>
    Function AdminAttributesUpdate(
                          ByVal TypeID As Integer,
                          ByVal tableName As String,
                          ByVal Description As String,
                          ByVal intValue1 As Integer,
                           ByVal intValue2 As Integer,
                           ByVal strCode As String,
                          ByVal updateAction As String,
                          ByVal UserID As Integer,
                          ByVal userS As String) As Integer


    <OperationContract()>
    Function AdminAttributesLoad(ByVal UserID As Integer,
                        ByVal userS As String) As DataSet

    <OperationContract()>
    Function AdminAdditionalSettingsLoad(ByVal UserID As Integer,
                       ByVal userS As String) As DataSet

    ''' <summary>
    ''' Settings changes travel in one glUpdateData value (updateName, key, int, int2) rather than
    ''' as separate arguments. Adding a field to that structure therefore changes the wire contract
    ''' for this call.
    ''' </summary>
    <OperationContract()>
    Function AdminAdditionalSettingsUpdate(ByVal gl As gartara.serviceDataContracts.glUpdateData,
                    ByVal UserID As Integer,
                    ByVal userS As String) As Integer

    <OperationContract()>
    Function glAccountTransactions(ByVal AccountID As Integer,
                       ByVal gl As gartara.serviceDataContracts.glData,
                       ByVal UserID As Integer,
                       ByVal userS As String) As DataSet

    <OperationContract()>
    Function glDefaultsLoad(ByVal UserID As Integer,
                       ByVal UserS As String) As DataSet

    <OperationContract()>
    Function glDefaultVerify(ByVal glDefaultAccount As String,
                    ByVal UserID As Integer,
                    ByVal userS As String) As DataTable

    <OperationContract()>
    Function glAccountBalance(ByVal AccountID As Integer,
            ByVal UserID As Integer,
            ByVal userS As String) As DataTable

    <OperationContract()>
    Function glAccountIndexLoad(ByVal UserID As Integer,
        ByVal UserS As String) As DataTable


    <OperationContract()>
    Function glAccountUpdate(ByVal AccountID As Integer,
                    ByVal AccountName As String,
                    ByVal TypeID As Integer,
                    ByVal Notes As String,
                    ByVal updateAction As String,
                    ByVal IsActive As Boolean,
                    ByVal UserID As Integer,
                    ByVal userS As String) As Integer

    <OperationContract()>
    Function glDefaultUpdate(ByVal AccountID As Integer,
            ByVal TaskName As String,
            ByVal UserID As Integer,
            ByVal userS As String)

End Interface
