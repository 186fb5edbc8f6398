' Adds two code sets to the partial Enum2 class, each a nested class of Shared functions returning
' fixed integers. glTrnTypes numbers its kinds 1 through 14 without gaps, while
' glJournalCategories uses non-sequential values, so callers need the function rather than any
' assumed order.
Partial Public Class Enum2
    Public Class glTrnTypes
        Public Shared Function SummaryTransfer() As Integer
            Return 1
        End Function

        Public Shared Function BadDebt() As Integer
            Return 2
        End Function

        Public Shared Function Journal() As Integer
            Return 3
        End Function

        Public Shared Function Invoice() As Integer
            Return 4
        End Function

        Public Shared Function OpeningBal() As Integer
            Return 5
        End Function

        Public Shared Function ProfitLossGrossProfit() As Integer
            Return 6
        End Function

        Public Shared Function ProfitLossNetProfit() As Integer
            Return 7
        End Function

        Public Shared Function Transfer() As Integer
            Return 8
        End Function

        Public Shared Function DiscountEarlyPayment() As Integer
            Return 9
        End Function

        Public Shared Function ReversePayment() As Integer
            Return 10
        End Function

        Public Shared Function SalesVoucher() As Integer
            Return 11
        End Function

        Public Shared Function ReturnNote() As Integer
            Return 12
        End Function

        Public Shared Function Refund() As Integer
            Return 13
        End Function

        Public Shared Function XPay() As Integer
            Return 14
        End Function

    End Class

    ''' <summary>
    ''' Values run 2, 22, 3, 33, 4, 61, 1 in declaration order and are all distinct within this
    ''' class. They do overlap other sets: GeneralJournal returns 1, the same as
    ''' glTrnTypes.SummaryTransfer, so a bare integer does not say which set it belongs to.
    ''' </summary>
    Public Class glJournalCategories
        Public Shared Function SupplierPayments() As Integer
            Return 2
        End Function

        Public Shared Function OtherExpensePayments() As Integer
            Return 22
        End Function

        Public Shared Function CustomerPayments() As Integer
            Return 3
        End Function

        Public Shared Function OtherBankDeposits() As Integer
            Return 33
        End Function

        Public Shared Function BankAndCreditCardTransfers() As Integer
            Return 4
        End Function

        Public Shared Function JournalSummaryTransfer() As Integer
            Return 61
        End Function

        Public Shared Function GeneralJournal() As Integer
            Return 1
        End Function
    End Class
End Class
