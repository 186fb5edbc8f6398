' Asks the accounts service which ledger account is set for a named GL default and keeps the
' answer in two public fields. Each verify method passes one fixed key to getAccount. A caller
' invokes the method for the account it needs and, on True, reads AccountID and AccountName from
' the same instance before another verify call overwrites them. A default that is not defined
' shows a message box and returns False.
Option Compare Text
Imports System.Windows.Forms
Public Class glDefault
  ''' <summary>
  ''' Filled by the most recent getAccount call. After any failed lookup it holds 0, and AccountName
  ''' holds an empty string.
  ''' </summary>
  Public AccountID As Integer
  Public AccountName As String

  Public Function verifyOutputTax() As Boolean
    Return getAccount("OutputTax")
  End Function

  Public Function verifyInputTax() As Boolean
    Return getAccount("InputTax")
  End Function

  Public Function verifySales() As Boolean
    Return getAccount("Sales")
  End Function
  Public Function verifySalesOther() As Boolean
    Return getAccount("Sales-Other")
  End Function
  Public Function verifySalesReturn() As Boolean
    Return getAccount("Sales-Returns")
  End Function

  Public Function verifyShippingSales() As Boolean
    Return getAccount("Sales-Shipping")
  End Function


  Public Function verifyPurchasingDirect() As Boolean
    Return getAccount("Purchasing-Direct")
  End Function

  Public Function verifyPurchasingOther() As Boolean
    Return getAccount("Purchases-Other")
  End Function

  Public Function verifyPurchasingReturn() As Boolean
    Return getAccount("Purchasing-Returns")
  End Function

  Public Function verifyPurchasingShipping() As Boolean
    Return getAccount("Purchasing-Shipping")
  End Function

  Public Function verifyDiscountAllowed() As Boolean
    Return getAccount("Discount-Allowed")
  End Function

  Public Function verifyDiscountReceived() As Boolean
    Return getAccount("Discount-Received")
  End Function

  Public Function verifyProfitLoss() As Boolean
    Return getAccount("ProfitLoss")
  End Function

  Public Function verifyOpeningStock() As Boolean
    Return getAccount("OpeningStock")
  End Function

  Public Function verifyOpeningWIPStock() As Boolean
    Return getAccount("WorkInProgress-OpeningStock")
  End Function

  Public Function verifyCreditors() As Boolean
    Return getAccount("Creditors")
  End Function

  Public Function verifyDebtors() As Boolean
    Return getAccount("Debtors")
  End Function

  Public Function verifyBadDebt() As Boolean
    Return getAccount("Bad-Debts")
  End Function

  Public Function verifyOpeningBalance() As Boolean
    Return getAccount("Opening-Balance")
  End Function

  Public Function verifyForeignExchangeLoss() As Boolean
    Return getAccount("ForeignExchangeLoss")
  End Function

  Public Function verifyForeignExchangeGain() As Boolean
    Return getAccount("ForeignExchangeGain")
  End Function

  Public Function verifySalesVouchers() As Boolean
    Return getAccount("Sales-Vouchers")
  End Function

  Public Function verifyDiscountPromotions() As Boolean
    Return getAccount("Discount-Promotions")
  End Function

  Public Function verifyUnrealisedForeignExhangeGainLoss() As Boolean
    Return getAccount("ForeignExchangeGainLossUnrealised")
  End Function


  Private Function getAccount(ByVal glDefault As String) As Boolean
    ' The fields are reset first, so a failed lookup never leaves the previous account in place.
    AccountID = 0
    AccountName = ""
    Dim dt As New DataTable
    Dim sh As gartara.IAccounts = Nothing
    Try
      sh = ChannelFactoryA.CreateChannel
      dt = sh.glDefaultVerify(glDefault, My.Settings.UserID, m_UserS)
      ' The channel is closed as soon as the reply arrives, before the rows are examined.
      DirectCast(sh, System.ServiceModel.ICommunicationObject).Close()
      ' No row means the key itself is not set up, so the message names the key passed in.
      If dt.Rows.Count = 0 Then
        MessageBox.Show(" GL Default " & glDefault & "  account is not defined.")
        Return False
      End If
      If dt.Rows.Count = 1 Then
        ' A single row whose AccountID is 0 or less is a default without a chosen account. Its
        ' TaskDescription is shown in place of the key.
        If dt.Rows(0)("AccountID") > 0 Then
          AccountID = dt.Rows(0)("AccountID")
          AccountName = dt.Rows(0)("AccountName")
          Return True
        Else
          MessageBox.Show(" GL Default " + dt.Rows(0)("TaskDescription") + "  account is not defined.")
          Return False
        End If
      End If
    Catch ex As Exception
      ' sh is Nothing if CreateChannel itself failed. Errors here are only logged, with no message
      ' box, and reported as False.
      If sh IsNot Nothing Then DirectCast(sh, System.ServiceModel.ICommunicationObject).Abort()
      Dim msg As String = "Ledger Functions - Unable to verify GL " & glDefault & " default."
      ErrorLog.WriteMsg(msg, ex, False)
      Return False
    End Try

    ' Two or more rows skip both checks and reach this point, so the method returns True while
    ' AccountID is still 0.
    Return True
  End Function
End Class
