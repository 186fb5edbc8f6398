' Draws fixed header and footer decoration onto a PDF page in absolute coordinates. Measured,
' aligned text goes through layout Text objects, and rules and plain strings go through direct
' Graphics calls. Both subs leave their Pen on the page Graphics, and StandFooter also leaves its
' Brush and Font, so later drawing on that page inherits them.
Imports Obmevel.PDF

Imports Obmevel.Drawing.Layout
Imports System.Drawing

Public Class pdfFunctions
    Shared Sub StandardHeaderContinuation(ByVal text As Obmevel.Drawing.Layout.Text.Text, ByVal docName As String, ByVal docNo As String, ByRef pdfPage As Obmevel.PDF.Page)
        Dim wstyle As New Obmevel.Drawing.Layout.Style

        wstyle.Font = New System.Drawing.Font("Arial", 8, FontStyle.Regular)
        wstyle.Brush = New SolidBrush(Color.Black)
        ' text is passed ByVal, so this replacement is local and the caller's object is untouched.
        text = New Obmevel.Drawing.Layout.Text.Text
        text.Style = wstyle
        text.Spacings.Bottom = 10
        text.Alignment = TextAlignment.Left
        text.Top = 20
        text.AddContent("Continuation: " & docName & "  " & docNo)
        text.Width = 570
        text.Left = 20
        text.Measure(pdfPage.Graphics)
        text.Draw(pdfPage.Graphics)

        pdfPage.Graphics.Pen = New Pen(Color.Gray, 2)
        ' Draws a grey rule just under the header text, inset 20 from each side.
        pdfPage.Graphics.DrawLine(20, 35, pdfPage.Width - 20, 35)

    End Sub

    Shared Sub StandFooter(ByVal text As Obmevel.Drawing.Layout.Text.Text, ByVal pc As Integer, ByVal pt As Integer, ByRef pdfPage As Obmevel.PDF.Page, ByVal Lines As Integer)
        Dim wstyle As New Obmevel.Drawing.Layout.Style

        wstyle.Font = New System.Drawing.Font("Arial", 8, FontStyle.Regular)
        wstyle.Brush = New SolidBrush(Color.Black)
        pdfPage.Graphics.Pen = New Pen(Color.Gray, 2)
        ' The footer rule sits 40 above the bottom edge, and the text lines start 5 and 15 below
        ' it.
        pdfPage.Graphics.DrawLine(20, pdfPage.Height - 40, pdfPage.Width - 20, pdfPage.Height - 40)

        text = New Obmevel.Drawing.Layout.Text.Text
        text.Style = wstyle
        text.Spacings.Bottom = 10
        text.Alignment = TextAlignment.Right
        text.Top = pdfPage.Height - 35
        text.AddContent(My.Settings.Website)
        text.Width = 280
        ' Both right-aligned boxes end at Width - 20, matching the rule's inset. On a 600-wide
        ' page, this box spans 300 to 580.
        text.Left = pdfPage.Width - 300
        text.Measure(pdfPage.Graphics)
        text.Draw(pdfPage.Graphics)

        text = New Obmevel.Drawing.Layout.Text.Text
        text.Style = wstyle
        text.Spacings.Bottom = 10
        text.Alignment = TextAlignment.Right
        text.Top = pdfPage.Height - 25
        text.AddContent("Page " & pc.ToString & " of " & pt.ToString)
        text.Width = 85
        text.Left = pdfPage.Width - 105
        text.Measure(pdfPage.Graphics)
        text.Draw(pdfPage.Graphics)
        pdfPage.Graphics.Brush = New SolidBrush(Color.Black)
        pdfPage.Graphics.Font = New System.Drawing.Font("Arial", 8)
        pdfPage.Graphics.DrawString(20, pdfPage.Height - 35, My.Settings.AccountName)
        Dim lnstr As String = ""
        ' When Lines is zero or negative, the line count is left off the date line.
        If Lines > 0 Then
            lnstr = "  Lines: " & Lines.ToString
        End If
        pdfPage.Graphics.DrawString(20, pdfPage.Height - 25, "Date Printed: " & Now.ToString & lnstr)
    End Sub
End Class
