Option Compare Text
Imports System.ServiceModel
Imports gartara
Imports pelrirex

''' <summary>
''' A list of quotation headers (ISales.QuotationHdrs): templates, prospects' quotations or current
''' customers' quotations raised in the chosen period; a row opens the quotation record.
''' </summary>
Partial Public Class TemplateIndexPage
    Private m_kind As ReportEnums.Quotations

    Public Sub New(kind As ReportEnums.Quotations)
        InitializeComponent()
        m_kind = kind
        Title = kind.ToString
        DateFrom.SelectedDate = Today.AddYears(-1)
        DateTill.SelectedDate = Today
    End Sub

    Protected Overrides Sub loadRecords()
        Try
            Dim gl As New serviceDataContracts.glData
            gl.fromDate = DateFrom.SelectedDate.GetValueOrDefault(Today).Date
            gl.tillDate = DateTill.SelectedDate.GetValueOrDefault(Today).Date.AddDays(1).AddMilliseconds(-1)
            ' Templates are saved under account -99; the other lists cover every account.
            Dim accountID As Integer = If(m_kind = ReportEnums.Quotations.Templates, -99, 0)
            Dim channel As ISales = ChannelFactoryS.CreateChannel
            Dim dt As DataTable = channel.QuotationHdrs(gl, m_kind, accountID, 0, My.Settings.UserID, m_UserS)
            CType(channel, ICommunicationObject).Close()
            showRecords(dt, dgQuotations, lblStatus)
        Catch ex As Exception
            ErrorLog.WriteMsg(StringsE.UnableToLoad(Title), ex, False)
        End Try
    End Sub

    ''' <summary>Opens the quotation in the single-record mode that belongs to this list.</summary>
    Private Sub MouseUp_HyperLinkQuotation(sender As Object, e As Input.MouseButtonEventArgs)
        Dim drv As DataRowView = CType(CType(sender, FrameworkElement).DataContext, DataRowView)
        Dim mode As ReportEnums.Quotations = ReportEnums.Quotations.current
        If m_kind = ReportEnums.Quotations.Templates Then mode = ReportEnums.Quotations.Template
        If m_kind = ReportEnums.Quotations.ProspectiveQuotations Then mode = ReportEnums.Quotations.euro_pro_new
        KeepAlive = True
        NavigationService.Navigate(New QuotationNcEditPage(CInt(drv("QuotationID")), mode))
    End Sub
End Class
