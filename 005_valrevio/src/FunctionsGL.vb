Option Compare Text
Public Class FunctionsGL
  ''' <summary>
  ''' taxable is untyped and compared late-bound. A zero amount returns the RecordZeroTax setting,
  ''' and any non-zero amount always returns True.
  ''' </summary>
  Public Shared Function recordTaxable(ByVal taxable) As Boolean
    If taxable = 0 And My.Settings.RecordZeroTax = True Then Return True
    If taxable = 0 And My.Settings.RecordZeroTax = False Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Returns an empty string when no cached GL transaction type has this CodeID.
  ''' </summary>
  Public Shared Function TransactionCodeName(TypeID As Integer) As String
    Dim dt As DataTable = AttributeCache.GLTransactionTypes()
    For j As Integer = 0 To dt.Rows.Count - 1
      If TypeID = dt.Rows(j)("CodeID") Then
        Return dt.Rows(j)("Code")
      End If
    Next
    Return ""
  End Function
End Class
