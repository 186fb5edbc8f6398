' Supplies the program's status, message and tool-tip texts through shared functions, each reading
' one entry of the Strings1a resources so callers never touch the resource class directly.
' Parameterless members return the stored text as it is. Overloads combine that text with caller
' data: a record name goes in front with a separating dash, and a count or number goes after two
' spaces. No state is kept, so members can be called in any order.
Imports pelrirex.My.Resources

Public Class Strings1

    Public Shared Function TransactionSaved() As String
        Return Strings1a.TransactionSaved.ToString
    End Function
    ''' <summary>
    ''' Appends the number after two spaces, formatted by Integer.ToString with the current culture;
    ''' for 42 the result is the saved text, two spaces, then 42.
    ''' </summary>
    Public Shared Function TransactionSaved(TransactionNo As Integer) As String
        Return Strings1a.TransactionSaved.ToString & "  " & TransactionNo.ToString
    End Function

    Public Shared Function RecordUpdated() As String
        Return Strings1a.RecordUpdated.ToString
    End Function

    ''' <summary>
    ''' Puts the caller's name first, so RecordUpdated("Customer") gives Customer, a
    ''' space-dash-space, then the updated text; an empty name leaves the result starting with the
    ''' dash.
    ''' </summary>
    Public Shared Function RecordUpdated(RecordName As String) As String
        Return RecordName & " - " & Strings1a.RecordUpdated.ToString
    End Function
    Public Shared Function RecordSaved() As String
        Return Strings1a.RecordSaved.ToString
    End Function

    Public Shared Function RecordNewRecordMode() As String
        Return Strings1a.RecordNewRecordMode.ToString
    End Function

    Public Shared Function RecordSaved(RecordName As String) As String
        Return RecordName & " - " & Strings1a.RecordSaved.ToString
    End Function
    Public Shared Function RecordDeleted() As String
        Return Strings1a.RecordDeleted.ToString
    End Function
    Public Shared Function RecordDeleted(RecordName As String) As String
        Return RecordName & " - " & Strings1a.RecordDeleted.ToString
    End Function
    Public Shared Function UserValidateFailed() As String
        Return Strings1a.UserValidateFailed.ToString
    End Function
    Public Shared Function StatusPreview() As String
        Return Strings1a.StatusPreview.ToString
    End Function
    Public Shared Function StatusTransactionStarted() As String
        Return Strings1a.StatusTransactionStarted.ToString
    End Function
    Public Shared Function StatusUpdate() As String
        Return Strings1a.StatusUpdate.ToString
    End Function
    ''' <summary>
    ''' The count goes after the label, so RecordsFound(3) yields the found text, two spaces and 3;
    ''' zero is printed as 0 rather than switching to the RecordNotFound text.
    ''' </summary>
    Public Shared Function RecordsFound(Count As Integer) As String
        Return Strings1a.RecordsFound.ToString & "  " & Count.ToString
    End Function

    Public Shared Function RecordFound() As String
        Return Strings1a.RecordFound.ToString
    End Function

    Public Shared Function RecordNotFound() As String
        Return Strings1a.RecordNotFound.ToString
    End Function

    ''' <summary>
    ''' An empty interval returns an empty string instead of the label alone. VB string equality
    ''' treats Nothing as equal to "", so a Nothing argument also takes this branch. Otherwise the
    ''' interval text follows the label after two spaces.
    ''' </summary>
    Public Shared Function DateInterval(Interval As String) As String
        If Interval = "" Then
            Return ""
        End If
        Return Strings1a.StatusDateInterval.ToString & "  " & Interval
    End Function
    ''' <summary>
    ''' The method name differs from the resource name ChangesHaveNotBeenSaved; callers must use the
    ''' name as spelled here.
    ''' </summary>
    Public Shared Function ChangesHaveNotBeenSavedl() As String
        Return Strings1a.ChangesHaveNotBeenSaved
    End Function
    Public Shared Function DocumentPrinted() As String
        Return Strings1a.DocumentPrinted.ToString
    End Function
    Public Shared Function PurchasingWaitSupplier() As String
        Return Strings1a.PurchasingWaitSupplier.ToString
    End Function

    Public Shared Function MsgNoTransactionsToPost() As String
        Return Strings1a.MsgNoTransactionsToPost.ToString
    End Function

    Public Shared Function LineUpdate() As String
        Return Strings1a.LineUpdate.ToString
    End Function

    Public Shared Function MsgNoRecordSelected() As String
        Return Strings1a.MsgNoRecordSelected.ToString
    End Function

    ''' <summary>
    ''' The tool-tip members add ThisRecord to their names, while the resources they read are named
    ''' ToolTipDeleteRecord and ToolTipUpdateRecord.
    ''' </summary>
    Public Shared Function ToolTipDeleteThisRecord() As String
        Return Strings1a.ToolTipDeleteRecord.ToString
    End Function
    Public Shared Function ToolTipUpdateThisRecord() As String
        Return Strings1a.ToolTipUpdateRecord.ToString
    End Function
    Public Shared Function ToolTipRemoveFromPreview() As String
        Return Strings1a.ToolTipRemoveFromPreview.ToString
    End Function
    Public Shared Function ToolTipInvalidValue() As String
        Return Strings1a.ToolTipInvalidValue.ToString
    End Function
    Public Shared Function ToolTipPressEnterToUpdate() As String
        Return Strings1a.ToolTipPressEnterToUpdate.ToString
    End Function

    Public Shared Function EmailFailed() As String
        Return Strings1a.EmailFailed.ToString
    End Function
    Public Shared Function Emailed() As String
        Return Strings1a.Emailed.ToString
    End Function

    Public Shared Function EmailFormatInvalid() As String
        Return Strings1a.EmailFormatInvalid.ToString
    End Function
    Public Shared Function EmailSetup() As String
        Return Strings1a.EMailSetup.ToString
    End Function

    Public Shared Function EmailStarted() As String
        Return Strings1a.EMailStarted.ToString
    End Function

    Public Shared Function EmailFileAttachmentNotFound() As String
        Return Strings1a.EMailFileAttachmentNotFound
    End Function
    Public Shared Function DocumentSetup() As String
        Return Strings1a.DocumentSetup.ToString
    End Function

    ''' <summary>
    ''' Address lookups have separate texts for a missing address, a missing default address and a
    ''' found address.
    ''' </summary>
    Public Shared Function AddressNotfound() As String
        Return Strings1a.AddressNotFound.ToString
    End Function

    Public Shared Function AddressDefaultAddressNotfound() As String
        Return Strings1a.AddressDefaultAddressNotFound.ToString
    End Function
    Public Shared Function AddressFound() As String
        Return Strings1a.AddressFound.ToString
    End Function

    Public Shared Function DateRequired() As String
        Return Strings1a.DateRequired.ToString
    End Function
    Public Shared Function DateRequiredAtOnce() As String
        Return Strings1a.DateRequiredAtOnce.ToString
    End Function

    ''' <summary>
    ''' Exposed under a longer name than its resource, UnitConversionNotDivisible, so searching by
    ''' one name will not find the other.
    ''' </summary>
    Public Shared Function UnitQuantityConversionNotDivisible() As String
        Return Strings1a.UnitConversionNotDivisible.ToString
    End Function


    Public Shared Function PickLineLock() As String
        Return Strings1a.PickLineLock
    End Function

    Public Shared Function EntityHeaderCustomer() As String
        Return Strings1a.EntityHeaderCustomer
    End Function


    Public Shared Function EntityHeaderSupplier() As String
        Return Strings1a.EntityHeaderSupplier
    End Function

    Public Shared Function None() As String
        Return Strings1a.None
    End Function

End Class
