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
  ''' Lists in cmb the journals raised from fromDate to the end of tillDate, newest first, by number
  ''' and name with the JournalNo as value (gjIndex, every category); gl keeps the interval for
  ''' the dates dialog.
  ''' </summary>
  Public Shared Sub loadJournalIndex(cmb As System.Windows.Controls.ComboBox, ByRef gl As gartara.serviceDataContracts.glData, fromDate As Date, tillDate As Date)
    gl.fromDate = fromDate.Date
    gl.tillDate = tillDate.Date.AddDays(1).AddMilliseconds(-1)
    Try
      Dim au As gartara.IAccountsJ = ChannelFactoryAJ.CreateChannel
      Dim dt As DataTable = au.gjIndex(gl, 0, My.Settings.UserID, m_UserS)
      CType(au, System.ServiceModel.ICommunicationObject).Close()
      dt.Columns.Add("Journal", GetType(String), "Convert(JournalNo, 'System.String') + '  ' + TransactionName")
      cmb.DisplayMemberPath = "Journal"
      cmb.SelectedValuePath = "JournalNo"
      cmb.ItemsSource = dt.DefaultView
    Catch ex As Exception
      ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad("Journals"), ex, False)
    End Try
  End Sub
End Class
