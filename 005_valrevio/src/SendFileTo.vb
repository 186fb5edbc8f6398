Imports System.Runtime.InteropServices

' The SendFileTo.MAPI wrapper of Windows' Simple MAPI: MAPISendMail from mapi32.dll hands a message
' with its recipients and attachments to the user's mail program, which shows it to be sent
' (SendMailPopup). Where mapi32.dll can't be loaded (no Windows, or no MAPI mail program), nothing
' is sent: SendMailPopup answers MAPI_E_FAILURE, which emailer reports as a failed e-mail (the
' SMTPAlways setting sends through the company's mail server instead).
Namespace SendFileTo

    Public Class MAPI
        Private Const MAPI_E_FAILURE As Integer = 2
        ''' <summary>
        ''' These two flags are sent together: MAPI_LOGON_UI lets Simple MAPI ask for a logon when
        ''' no session exists, and MAPI_DIALOG opens the compose window so the user sends the
        ''' message.
        ''' </summary>
        Private Const MAPI_LOGON_UI As Integer = &H1
        Private Const MAPI_DIALOG As Integer = &H8
        ''' <summary>
        ''' Every recipient added here is a primary (To) recipient.
        ''' </summary>
        Private Const MAPI_TO As Integer = 1

        ''' <summary>
        ''' Both lists only grow, and nothing clears them. A second SendMailPopup on the same
        ''' instance therefore uses everything added so far.
        ''' </summary>
        Private ReadOnly m_recipients As New List(Of MapiRecipDesc)
        Private ReadOnly m_attachments As New List(Of MapiFileDesc)

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Class MapiMessage
            Public ulReserved As Integer
            Public lpszSubject As String
            Public lpszNoteText As String
            Public lpszMessageType As String
            Public lpszDateReceived As String
            Public lpszConversationID As String
            Public flFlags As Integer
            Public lpOriginator As IntPtr
            Public nRecipCount As Integer
            Public lpRecips As IntPtr
            Public nFileCount As Integer
            Public lpFiles As IntPtr
        End Class

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Structure MapiRecipDesc
            Public ulReserved As Integer
            Public ulRecipClass As Integer
            Public lpszName As String
            Public lpszAddress As String
            Public ulEIDSize As Integer
            Public lpEntryID As IntPtr
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Structure MapiFileDesc
            Public ulReserved As Integer
            Public flFlags As Integer
            Public nPosition As Integer
            Public lpszPathName As String
            Public lpszFileName As String
            Public lpFileType As IntPtr
        End Structure

        <DllImport("mapi32.dll", CharSet:=CharSet.Ansi)>
        Private Shared Function MAPISendMail(lhSession As IntPtr, ulUIParam As IntPtr, lpMessage As MapiMessage, flFlags As Integer, ulReserved As Integer) As Integer
        End Function

        Public Sub AddRecipientTo(email As String)
            ' The name shows the bare address, and the SMTP: prefix gives MAPI the address type.
            m_recipients.Add(New MapiRecipDesc With {.ulRecipClass = MAPI_TO, .lpszName = email, .lpszAddress = "SMTP:" & email})
        End Sub

        ' An empty path (emailer's voucher e-mail) adds no attachment.
        Public Sub AddAttachment(strAttachmentFileName As String)
            If strAttachmentFileName = "" Then Return
            ' An nPosition of -1 keeps the attachment out of the body text. The shown name is the
            ' last part of the path, so reports\inv.pdf appears as inv.pdf.
            m_attachments.Add(New MapiFileDesc With {.nPosition = -1, .lpszPathName = strAttachmentFileName, .lpszFileName = IO.Path.GetFileName(strAttachmentFileName)})
        End Sub

        Public Function SendMailPopup(strSubject As String, strBody As String) As Integer
            Dim msg As New MapiMessage With {.lpszSubject = strSubject, .lpszNoteText = strBody,
                .nRecipCount = m_recipients.Count, .lpRecips = ToMemory(m_recipients),
                .nFileCount = m_attachments.Count, .lpFiles = ToMemory(m_attachments)}
            Try
                ' Both the session and the parent window are null. The call returns when the
                ' compose window closes, and 0 means success.
                Return MAPISendMail(IntPtr.Zero, IntPtr.Zero, msg, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
            Catch ex As DllNotFoundException
                Return MAPI_E_FAILURE
            Catch ex As EntryPointNotFoundException
                Return MAPI_E_FAILURE
            Finally
                ' The arrays are freed whether the call returned or threw. The counts still match
                ' those used by ToMemory, because the lists have not changed since then.
                FreeMemory(Of MapiRecipDesc)(msg.lpRecips, m_recipients.Count)
                FreeMemory(Of MapiFileDesc)(msg.lpFiles, m_attachments.Count)
            End Try
        End Function

        ' The items as the unmanaged array MAPI reads; none gives a null pointer.
        Private Shared Function ToMemory(Of T)(items As List(Of T)) As IntPtr
            If items.Count = 0 Then Return IntPtr.Zero
            Dim size As Integer = Marshal.SizeOf(GetType(T))
            ' Every element takes SizeOf bytes in one block, so three recipients need 3 × size
            ' bytes, with element i at offset i × size.
            Dim p As IntPtr = Marshal.AllocHGlobal(size * items.Count)
            For i As Integer = 0 To items.Count - 1
                ' fDeleteOld is False because the block is fresh. StructureToPtr makes unmanaged
                ' copies of the strings, which FreeMemory later releases.
                Marshal.StructureToPtr(items(i), IntPtr.Add(p, i * size), False)
            Next
            Return p
        End Function

        Private Shared Sub FreeMemory(Of T)(p As IntPtr, count As Integer)
            ' A null pointer comes from an empty list, so there is nothing to free.
            If p = IntPtr.Zero Then Return
            Dim size As Integer = Marshal.SizeOf(GetType(T))
            For i As Integer = 0 To count - 1
                ' DestroyStructure frees each element's string copies before FreeHGlobal releases
                ' the block itself. Without it those copies would stay allocated.
                Marshal.DestroyStructure(IntPtr.Add(p, i * size), GetType(T))
            Next
            Marshal.FreeHGlobal(p)
        End Sub
    End Class

End Namespace
