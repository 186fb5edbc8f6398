Option Compare Text
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Input
Imports pelrirex
Imports pelrirex.Strings1
Imports mireto
Imports gartara
Public Class emailer
    ''' <summary>
    ''' Connection settings copied from the first row of the mail server table by
    ''' loadServerSettings; sendEmailUsingSMTP reads them on every send.
    ''' </summary>
    Private m_ServerName, m_UserName, m_passWord As String
    Private m_enableSSL As Boolean
    ''' <summary>
    ''' Starts as the server's bodyHTML value, but the six-argument sendEmail overwrites it and the
    ''' new value persists for later sends on the same instance.
    ''' </summary>
    Private m_markBodyHTML As Boolean
    Private m_PortNo As Integer
    ''' <summary>
    ''' True only when the constructor's load found at least one settings row without error.
    ''' </summary>
    Public SettingsLoaded As Boolean = False
    Public Sub New()
        SettingsLoaded = loadServerSettings()
    End Sub
    ''' <summary>
    ''' Reads mail server settings from the shared "Attributes" cache, falling back to a service
    ''' call whose result is then cached, so later emailers skip the service. Returns False when the
    ''' table has no rows or any step throws, logging the exception in that case.
    ''' </summary>
    Private Function loadServerSettings() As Boolean
        Try
            Dim dt As New DataTable
            dt.MinimumCapacity = 1
            Dim cacheMgr As Microsoft.Practices.EnterpriseLibrary.Caching.CacheManager
            cacheMgr = Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Attributes")
            If cacheMgr.Contains("dtMailServerSettings") Then
                ' On a cache hit the stored table is reused as is until flushEmailServerSettings
                ' removes it.
                dt = cacheMgr.GetData("dtMailServerSettings")
            Else
                Dim ch As ICompany = ChannelFactoryC.CreateChannel
                Try
                    dt = ch.loadMailServerDetails(My.Settings.AccountID, My.Settings.UserID, m_UserS)
                    ' The channel is closed on success and aborted on failure, because closing a
                    ' faulted channel would raise a second exception; the rethrow passes the
                    ' original error to the outer handler.
                    CType(ch, System.ServiceModel.ICommunicationObject).Close()
                Catch
                    CType(ch, System.ServiceModel.ICommunicationObject).Abort()
                    Throw
                End Try
                ' The table is cached before its row count is checked, so an empty result is
                ' cached too and later loads keep returning False until the entry is flushed.
                Call cacheMgr.Add("dtMailServerSettings", dt)
            End If
            If dt.Rows.Count > 0 Then
                ' Only the first row is used. Values are converted implicitly, so a DBNull or
                ' non-numeric value throws into the catch, which returns False, while fields
                ' assigned before the failing column keep their new values.
                m_ServerName = dt.Rows(0).Item("Server")
                m_UserName = dt.Rows(0).Item("Username")
                m_passWord = dt.Rows(0).Item("Password")
                m_enableSSL = dt.Rows(0).Item("enableSSL")
                m_markBodyHTML = dt.Rows(0).Item("bodyHTML")
                m_PortNo = dt.Rows(0)("PortNo")
            Else
                Return False
            End If
        Catch ex As Exception
            Call ErrorLog.WriteMsg("Error - unable load mail settings", ex, False)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sets the HTML flag for this send and all later sends from this instance, then sends over
    ''' SMTP.
    ''' </summary>
    Public Function sendEmail(ByVal fromAddress As String, ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal attachMentFilePath As String, ByVal MarkBodyAsHTML As Boolean) As Boolean
        m_markBodyHTML = MarkBodyAsHTML
        Return sendEmailUsingSMTP(fromAddress, toAddress, subject, body, attachMentFilePath)
    End Function
    ''' <summary>
    ''' Uses whatever HTML flag the instance currently holds: the server's bodyHTML value unless the
    ''' other overload changed it.
    ''' </summary>
    Public Function sendEmail(ByVal fromAddress As String, ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal attachMentFilePath As String) As Boolean
        Return sendEmailUsingSMTP(fromAddress, toAddress, subject, body, attachMentFilePath)
    End Function


    ''' <summary>
    ''' Builds one message and sends it synchronously with the loaded settings and explicit
    ''' credentials. Returns True on success; otherwise it shows the error, with inner exception
    ''' details when present, and returns False.
    ''' </summary>
    Private Function sendEmailUsingSMTP(ByVal fromAddress As String, ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal attachMentFilePath As String) As Boolean
        Try
            Using mailMsg As New MailMessage()
                mailMsg.Subject = subject
                mailMsg.Body = body
                ' MailAddressCollection.Add accepts a comma-separated list, so several recipients
                ' can share one string; an empty or malformed address throws into the catch.
                mailMsg.To.Add(toAddress)
                mailMsg.From = New MailAddress(fromAddress)
                mailMsg.IsBodyHtml = m_markBodyHTML
                ' In VB, Nothing compares equal to "", so both a null path and an empty path skip
                ' the attachment.
                If attachMentFilePath <> "" Then
                    mailMsg.Attachments.Add(New Attachment(attachMentFilePath))
                End If

                ' Both Using blocks dispose on exit, which releases the attachment's file handle
                ' even when Send throws.
                Using mailClient As New SmtpClient
                    mailClient.Host = m_ServerName
                    mailClient.Port = m_PortNo
                    mailClient.UseDefaultCredentials = False
                    mailClient.EnableSsl = m_enableSSL
                    mailClient.Credentials = New System.Net.NetworkCredential(m_UserName, m_passWord)
                    mailClient.Send(mailMsg)
                End Using
            End Using
        Catch ex As Exception
            Dim errmsg As String = ""
            If ex.InnerException IsNot Nothing Then
                errmsg = ex.InnerException.ToString
            End If
            MessageBox.Show("SMTP mail  error " & ex.Message & ",  " & errmsg)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends through the installed MAPI client instead of SMTP and returns its raw result code; the
    ''' callers below treat only values above 1 as failure.
    ''' </summary>
    Public Shared Function MapiSend(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal filepath As String) As Integer
        Dim MAPIResult As Integer
        ''''This function uses the installed MAPI client
        ''''it mighe come with a popup confirming that an external product is trying to send email.

        Dim MapiClient As New valrevio.SendFileTo.MAPI
        MapiClient.AddAttachment(filepath)
        MapiClient.AddRecipientTo(toAddress)

        ' Send the email using the given Subject and Body  
        MAPIResult = MapiClient.SendMailPopup(subject, body.ToString)
        Return MAPIResult
    End Function

    ''' <summary>
    ''' Removes the cached settings table so the next emailer created reloads it from the service,
    ''' which is needed after the server settings change or after an empty result was cached.
    ''' </summary>
    Public Shared Sub flushEmailServerSettings()
        Dim cacheMgr As Microsoft.Practices.EnterpriseLibrary.Caching.CacheManager
        cacheMgr = Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Attributes")
        Call cacheMgr.Remove("dtMailServerSettings")
    End Sub
    ''' <summary>
    ''' Builds a plain-text cover message for an existing document and sends it with the file
    ''' attached, by SMTP when SMTPAlways is set and by MAPI otherwise. Returns the Emailed() text
    ''' on success; a missing file, failed settings load, failed send or any exception gives a
    ''' failure text, and an exception is logged first.
    ''' </summary>
    Public Shared Function SetUpMessageAndSend(ByVal docPath As String, ByVal ToAccountName As String, ByVal ToContact As String, ByVal ToEmail As String, ByVal docName As String, ByVal FromContact As String, ByVal FromEmail As String, ByVal FromTelNo As String) As String
        Try
            ' Checked before the body is built, so a missing attachment stops with a message
            ' instead of a send error.
            If My.Computer.FileSystem.FileExists(docPath) = False Then
                MessageBox.Show(EmailFileAttachmentNotFound, EmailSetup, MessageBoxButton.OK, MessageBoxImage.Information)
                Return EmailFailed()
            End If
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("To:")
            ' Body layout: a To block (optional contact, then account), a From block (optional
            ' contact, then own account name), the document line, a contact block with optional
            ' email and phone, then a dashed rule and the footer. A null ToContact or FromContact
            ' throws here and ends in the catch.
            If ToContact.Length > 0 Then
                sb.AppendLine(ToContact)
            End If
            sb.AppendLine(ToAccountName)
            sb.AppendLine("")
            sb.AppendLine("From:")
            If FromContact.Length > 0 Then sb.AppendLine(FromContact)
            sb.AppendLine(My.Settings.AccountName)
            sb.AppendLine("")
            sb.AppendLine("Our " & docName & " is attached")
            sb.AppendLine("")
            sb.AppendLine("If you have a query, please contact us at:")
            sb.AppendLine("")
            If FromContact.Length > 0 Then sb.AppendLine(FromContact)
            sb.AppendLine(My.Settings.AccountName)
            If FromEmail.ToString <> "" Then
                sb.AppendLine("email: " & FromEmail)
            End If
            If FromTelNo <> "" Then
                sb.AppendLine("telno: " & FromTelNo)
            End If
            sb.AppendLine("")
            sb.AppendLine("")
            Dim footer As String = Strings2.Footer
            Dim line As New System.Text.StringBuilder
            ' The loop runs from 0 to Length inclusive, so the rule is one dash longer than the
            ' footer: a 20-character footer gets 21 dashes.
            For i As Integer = 0 To footer.Length
                line = line.Append("-")
            Next
            sb.AppendLine(line.ToString)
            sb.AppendLine(footer)
            ' The subject is the own account name, a period and a space, then docName; for
            ' example, account "North" and docName "Invoice 12" give "North. Invoice 12".
            Dim Subj As String = My.Settings.AccountName & ". " & docName
            ''''If there is no installed email client or this is a request on the server which means there is no logged in user, it must be sent via SMTP          
            If My.Settings.SMTPAlways = True Then
                Dim myEmailer As New emailer
                ' The constructor has already loaded the settings, so this second load reads the
                ' cached table, and its result decides whether to continue.
                If myEmailer.loadServerSettings = False Then
                    Return EmailFailed()
                End If
                If myEmailer.sendEmail(FromEmail, ToEmail, Subj, sb.ToString, docPath) = False Then
                    Return EmailFailed()
                End If
            Else
                Dim returnValue As Integer = MapiSend(ToEmail, Subj, sb.ToString, docPath)
                ' Results 0 and 1 both count as sent; only larger codes are reported as a failure.
                If returnValue > 1 Then
                    Return EmailFailed()
                End If
            End If
        Catch ex As Exception
            Call ErrorLog.WriteMsg(StringsE.UnableToCreateEmail(docName), ex, False)
            Return Strings1.EmailFailed
        End Try
        Return Emailed()
    End Function
    ''' <summary>
    ''' Follows the same flow as SetUpMessageAndSend, including the attachment check and the SMTP or
    ''' MAPI choice; only the body differs, with shipped-order wording and a shipment number line.
    ''' </summary>
    Public Shared Function SetUpMessageAndSendShipping(ByVal docPath As String, ByVal ToAccountName As String, ByVal ToContact As String, ByVal ToEmail As String, ByVal docName As String, ByVal FromContact As String, ByVal FromEmail As String, ByVal FromTelNo As String, ByVal ShipmentNo As String) As String
        Try
            If My.Computer.FileSystem.FileExists(docPath) = False Then
                MessageBox.Show(EmailFileAttachmentNotFound, EmailSetup, MessageBoxButton.OK, MessageBoxImage.Information)
                Return EmailFailed()
            End If
            Dim curWaitCursor As Cursor = Cursors.Wait
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("To:")
            If ToContact.Length > 0 Then
                sb.AppendLine(ToContact)
            End If
            sb.AppendLine(ToAccountName)
            sb.AppendLine("")
            sb.AppendLine("From:")
            If FromContact.Length > 0 Then sb.AppendLine(FromContact)
            sb.AppendLine(My.Settings.AccountName)
            sb.AppendLine("")
            sb.AppendLine("Your order has shipped. Please see attached document for details")
            ' ShipmentNo is inserted as given, so an empty value still prints the label.
            sb.AppendLine("Shipment No: " & ShipmentNo)
            sb.AppendLine("")
            sb.AppendLine("If you have a query, please contact us at:")
            sb.AppendLine("")
            If FromContact.Length > 0 Then sb.AppendLine(FromContact)
            sb.AppendLine(My.Settings.AccountName)
            If FromEmail.ToString <> "" Then
                sb.AppendLine("email: " & FromEmail)
            End If
            If FromTelNo <> "" Then
                sb.AppendLine("telno: " & FromTelNo)
            End If
            sb.AppendLine("")
            sb.AppendLine("")
            Dim footer As String = Strings2.Footer
            Dim line As New System.Text.StringBuilder
            For i As Integer = 0 To footer.Length
                line = line.Append("-")
            Next
            sb.AppendLine(line.ToString)
            sb.AppendLine(footer)
            Dim Subj As String = My.Settings.AccountName & ". " & docName
            ''''If there is no installed email client or this is a request on the server which means there is no logged in user, it must be sent via SMTP          
            If My.Settings.SMTPAlways = True Then
                Dim myEmailer As New emailer
                If myEmailer.loadServerSettings = False Then
                    Return EmailFailed()
                End If
                If myEmailer.sendEmail(FromEmail, ToEmail, Subj, sb.ToString, docPath) = False Then
                    Return EmailFailed()
                End If
            Else
                Dim returnValue As Integer = MapiSend(ToEmail, Subj, sb.ToString, docPath)
                If returnValue > 1 Then
                    Return EmailFailed()
                End If
            End If
            curWaitCursor = Cursors.Arrow
        Catch ex As Exception
            Call ErrorLog.WriteMsg(StringsE.UnableToCreateEmail(docName), ex, False)
            Return Strings1.EmailFailed
        End Try
        Return Emailed()
    End Function
    ''' <summary>
    ''' Follows the same sending flow with no attachment and no file check, passing an empty path to
    ''' both the SMTP and MAPI routes. The body states the voucher value, validity period and code.
    ''' </summary>
    Public Shared Function SetUpMessageAndSendSalesVoucher(ByVal ToAccountName As String, ByVal ToContact As String, ByVal ToEmail As String, ByVal docName As String, ByVal FromContact As String, ByVal FromEmail As String, ByVal FromTelNo As String, ByVal VoucherValue As Decimal, ByVal CurrencySymbol As String, ByVal VoucherDays As Integer, ByVal VoucherCode As String) As String
        Try
            Dim curWaitCursor As Cursor = Cursors.Wait
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("To:")
            If ToContact.Length > 0 Then
                sb.AppendLine(ToContact)
            End If
            sb.AppendLine(ToAccountName)
            sb.AppendLine("")
            sb.AppendLine("From:")
            If FromContact.Length > 0 Then sb.AppendLine(FromContact)
            sb.AppendLine(My.Settings.AccountName)
            sb.AppendLine("")
            ' "N2" formats with two decimals and the current culture's group separator, so 1234.5
            ' with symbol "$" reads "$1,234.50" under an English culture.
            sb.AppendLine("A sales voucher for " & CurrencySymbol & VoucherValue.ToString("N2") & " is enclosed")
            sb.AppendLine("")
            ' The expiry is counted from the moment the message is built: VoucherDays of 30 prints
            ' the date 30 days after today, and 0 prints today's date.
            sb.AppendLine("The voucher is valid for " & VoucherDays.ToString & " days. Expiry Date: " & Now.AddDays(VoucherDays).ToLongDateString)
            sb.AppendLine("")
            sb.AppendLine("Please quote the voucher code: " & VoucherCode & " when making an order.")
            sb.AppendLine("")
            sb.AppendLine("If you have a query, please contact us at:")
            sb.AppendLine("")
            If FromContact.Length > 0 Then sb.AppendLine(FromContact)
            sb.AppendLine(My.Settings.AccountName)
            If FromEmail.ToString <> "" Then
                sb.AppendLine("email: " & FromEmail)
            End If
            If FromTelNo <> "" Then
                sb.AppendLine("telno: " & FromTelNo)
            End If
            sb.AppendLine("")
            sb.AppendLine("")
            Dim footer As String = Strings2.Footer
            Dim line As New System.Text.StringBuilder
            For i As Integer = 0 To footer.Length
                line = line.Append("-")
            Next
            sb.AppendLine(line.ToString)
            sb.AppendLine(footer)
            Dim Subj As String = My.Settings.AccountName & ". " & docName
            ''''If there is no installed email client or this is a request on the server which means there is no logged in user, it must be sent via SMTP          
            If My.Settings.SMTPAlways = True Then
                Dim myEmailer As New emailer
                If myEmailer.loadServerSettings = False Then
                    Return EmailFailed()
                End If
                ' An empty path makes sendEmailUsingSMTP skip the attachment.
                If myEmailer.sendEmail(FromEmail, ToEmail, Subj, sb.ToString, "") = False Then
                    Return EmailFailed()
                End If
            Else
                Dim returnValue As Integer = MapiSend(ToEmail, Subj, sb.ToString, "")
                If returnValue > 1 Then
                    Return EmailFailed()
                End If
            End If
            curWaitCursor = Cursors.Arrow
        Catch ex As Exception
            Call ErrorLog.WriteMsg(StringsE.UnableToCreateEmail(docName), ex, False)
            Return Strings1.EmailFailed
        End Try
        Return Emailed()
    End Function

    ''' <summary>
    ''' Checks the sender address first, then the recipient, and stops at the first invalid one with
    ''' a message naming the account (own account for the sender, ToAccountName for the recipient)
    ''' and the lower-cased address type. Returns True only when both addresses pass EMail.valid.
    ''' </summary>
    Public Shared Function ValidateEmail(ByVal fromEmail As String, ByVal FromTypeID As ReportEnums.AddressTypes, ByVal toEMail As String, ByVal ToAccountName As String, ByVal ToTypeID As ReportEnums.AddressTypes) As Boolean
        If EMail.valid(fromEmail) = False Then
            MessageBox.Show(My.Settings.AccountName & ":  " & Addresses.Type(FromTypeID).ToString.ToLower & " " & Strings1.EmailFormatInvalid.ToLower, EmailSetup, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        If EMail.valid(toEMail) = False Then
            MessageBox.Show(ToAccountName & ":  " & Addresses.Type(ToTypeID).ToString.ToLower & " " & Strings1.EmailFormatInvalid.ToLower, EmailSetup, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return True
    End Function


End Class
