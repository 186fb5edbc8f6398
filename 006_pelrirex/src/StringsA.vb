' Gives accounting texts, such as balance-check results and journal names, each read from one
' StringsA1 resource entry with nothing added. Journal names come in a full form and an
' abbreviated form kept as separate resource entries, so changing one text leaves the other as it
' was. The class holds no state.
Imports pelrirex.My.Resources

Public Class StringsA
    Public Shared Function AccountTotalsBalanced() As String
        Return StringsA1.AccountTotalsBalanced.ToString
    End Function
    Public Shared Function AccountTotalsNotBalanced() As String
        Return StringsA1.AccountTotalsNotBalanced.ToString
    End Function
    Public Shared Function NoPostingRequired() As String
        Return StringsA1.NoPostingRequired.ToString
    End Function
    Public Shared Function BalanceTransfer() As String
        Return StringsA1.BalanceTransfer.ToString
    End Function
    Public Shared Function JRNForExchangeAdjustment() As String
        Return StringsA1.JRNForExchangeAdjustment.ToString
    End Function
    ''' <summary>
    ''' Function names use the JRNName prefix while the resources are named Journal..., and
    ''' PrePayments maps to JournalPrepayments.
    ''' </summary>
    Public Shared Function JRNNamePrePayments() As String
        Return StringsA1.JournalPrepayments.ToString
    End Function
    Public Shared Function JRNNameSales() As String
        Return StringsA1.JournalSales.ToString
    End Function
    Public Shared Function JRNNamePurchasing() As String
        Return StringsA1.JournalPurchasing.ToString
    End Function
    Public Shared Function JRNNameDebitNotes() As String
        Return StringsA1.JournalDebitNotes.ToString
    End Function
    Public Shared Function JRNNameCreditNotes() As String
        Return StringsA1.JournalCreditNotes.ToString
    End Function
    Public Shared Function JRNNameSalesVouchers() As String
        Return StringsA1.JournalSalesVouchers
    End Function
    Public Shared Function JRNNameSalesDiscounts() As String
        Return StringsA1.JournalSalesDiscounts
    End Function
    ''' <summary>
    ''' Abbreviations cover sales, purchasing, debit notes and credit notes only; prepayments,
    ''' vouchers and discounts have no abbreviated form here.
    ''' </summary>
    Public Shared Function JRNNameSalesAbrv() As String
        Return StringsA1.JournalSalesAbrv.ToString
    End Function
    Public Shared Function JRNNamePurchasingAbrv() As String
        Return StringsA1.JournalPurchasingAbrv.ToString
    End Function
    Public Shared Function JRNNameDebitNotesAbrv() As String
        Return StringsA1.JournalDebitNotesAbrv.ToString
    End Function
    Public Shared Function JRNNameCreditNotesAbrv() As String
        Return StringsA1.JournalCreditNotesabrv.ToString
    End Function
End Class
