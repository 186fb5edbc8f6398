Imports System.Resources
Imports pelrirex.My.Resources

''' <summary>
''' Shared error messages over the StringsEa resources. Most go to ErrorLog.WriteMsg, so each
''' reads "name - message[ detail]"; an empty name leaves the message alone.
''' </summary>
Public Class StringsE
    ''' <summary>
    ''' Looks up the StringsEa resources in this assembly. GetString returns Nothing for a key that
    ''' is not there.
    ''' </summary>
    Private Shared ReadOnly res As New ResourceManager("pelrirex.StringsEa", GetType(StringsE).Assembly)

    ''' <summary>
    ''' Builds the text as name, then message, then detail. For example, name "Sales" and detail
    ''' "timeout" give "Sales - message timeout", and an empty name and detail give the message
    ''' alone.
    ''' </summary>
    Private Shared Function Msg(name As String, key As String, Optional detail As String = "") As String
        Dim text As String = res.GetString(key)
        ' A Nothing detail compares equal to "" in Visual Basic, so it adds nothing, just as an
        ' empty one does.
        If detail <> "" Then text = text & " " & detail
        If name <> "" Then text = name & " - " & text
        Return text
    End Function

    ''' <summary>
    ''' Returns the bare resource text, with no name prefix.
    ''' </summary>
    Public Shared Function TrnFailedAtServer() As String
        Return res.GetString("TrnFailedAtServer")
    End Function
    ''' <summary>
    ''' Comes from the Strings1a resources rather than StringsEa.
    ''' </summary>
    Public Shared Function NoRecordSelected() As String
        Return Strings1a.MsgNoRecordSelected
    End Function
    ''' <summary>
    ''' UnableToLoad and UnableToUpdateRecord are the only messages that take a detail; the others
    ''' always pass none.
    ''' </summary>
    Public Shared Function UnableToLoad(name As String, Optional detail As String = "") As String
        Return Msg(name, "UnableToLoad", detail)
    End Function
    Public Shared Function UnableToUpdateRecord(name As String, Optional detail As String = "") As String
        Return Msg(name, "UnableToUpdateRecord", detail)
    End Function
    ''' <summary>
    ''' Each wrapper passes its own name as the resource key, so renaming one without renaming the
    ''' key makes GetString return Nothing.
    ''' </summary>
    Public Shared Function UnableToPrint(name As String) As String
        Return Msg(name, "UnableToPrint")
    End Function
    Public Shared Function UnableToReadSavedIndexFile(name As String) As String
        Return Msg(name, "UnableToReadSavedIndexFile")
    End Function
    Public Shared Function UnableToDelete(name As String) As String
        Return Msg(name, "UnableToDelete")
    End Function
    Public Shared Function UnableToAddRecord(name As String) As String
        Return Msg(name, "UnableToAddRecord")
    End Function
    Public Shared Function UnableToReadFileForImport(name As String) As String
        Return Msg(name, "UnableToReadFileForImport")
    End Function
    Public Shared Function UnableToSaveTransaction(name As String) As String
        Return Msg(name, "UnableToSaveTransaction")
    End Function
    Public Shared Function UnableToGenerateDocument(name As String) As String
        Return Msg(name, "UnableToGenerateDocument")
    End Function
    Public Shared Function UnableToValidate(name As String) As String
        Return Msg(name, "UnableToValidate")
    End Function
    Public Shared Function UnableToSaveRecord(name As String) As String
        Return Msg(name, "UnableToSaveRecord")
    End Function
    Public Shared Function UnableToCreateEmail(name As String) As String
        Return Msg(name, "UnableToCreateEmail")
    End Function
End Class
