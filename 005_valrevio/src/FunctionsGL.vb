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

  ''' <summary>
  ''' Fills a journal picker with the journals raised from fromDate to the end of tillDate, newest
  ''' first; a JournalFilter above 1 keeps that journal category only. The selected value is the
  ''' journal number. gl is left holding the range.
  ''' </summary>
  Public Shared Sub loadJournalIndex(ByVal cmb As ComboBox, ByRef gl As gartara.serviceDataContracts.glData, ByVal fromDate As Date, ByVal tillDate As Date, Optional ByVal JournalFilter As Integer = 0)
    gl.fromDate = fromDate.Date
    gl.tillDate = tillDate.Date.AddDays(1).AddMilliseconds(-1)
    Dim au As gartara.IAccountsJ = ChannelFactoryAJ.CreateChannel
    cmb.DisplayMemberPath = "TransactionName"
    cmb.SelectedValuePath = "JournalNo"
    cmb.ItemsSource = au.gjIndex(gl, JournalFilter, My.Settings.UserID, m_UserS).DefaultView
    CType(au, System.ServiceModel.Channels.IChannel).Close()
  End Sub
End Class
