' Stand-in for the SendFileTo.MAPI wrapper of Windows' Simple MAPI, which hands a message with its
' recipients and attachments to the user's mail program. No mail program is reachable through MAPI
' here, so nothing is sent: SendMailPopup answers MAPI_E_FAILURE, which emailer reports as a failed
' e-mail (the SMTPAlways setting sends through the company's mail server instead).
Namespace SendFileTo

    Public Class MAPI
        Private Const MAPI_E_FAILURE As Integer = 2

        Public Sub AddRecipientTo(email As String)
        End Sub

        Public Sub AddAttachment(strAttachmentFileName As String)
        End Sub

        Public Function SendMailPopup(strSubject As String, strBody As String) As Integer
            Return MAPI_E_FAILURE
        End Function
    End Class

End Namespace
