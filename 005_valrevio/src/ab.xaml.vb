' Binds the elements of the trial balance page's markup to typed fields and subscribes the page's
' handler methods to their events. Connect receives an integer id and the element object, and each
' id maps to exactly one field and a fixed set of event subscriptions. Ids 1 through 17 are
' handled, and each of those branches returns right after wiring its element. Every field stays
' Nothing until its id has been connected.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup

Partial Public Class TrialBalancePage
    Inherits Page
    Implements IComponentConnector

    ''' <summary>
    ''' Set to True only by Connect when an id outside 1 to 17 arrives, because every matching
    ''' branch returns before reaching that assignment.
    ''' </summary>
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' Receives the element passed with id 1, cast to this page type; its Loaded and Unloaded
    ''' events are routed to Page_Loaded and Page_UnLoaded.
    ''' </summary>
    Friend WithEvents acc_gl_trial_bal As TrialBalancePage

    Friend WithEvents lblAccountYearStart As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Set by id 3; its SelectedDateChanged is subscribed to
    ''' DatePickerTransaction_SelectedDateChanged.
    ''' </summary>
    Friend WithEvents DatePickerTransaction As System.Windows.Controls.DatePicker

    Friend WithEvents chkDecimals As System.Windows.Controls.CheckBox

    Friend WithEvents sep1 As System.Windows.Controls.Border

    Friend WithEvents btnProfitLossPost As System.Windows.Controls.Button

    Friend WithEvents btnRefresh As System.Windows.Controls.Button

    Friend WithEvents btnCreatePDF As System.Windows.Controls.Button

    Friend WithEvents btnCopyClipBoard As System.Windows.Controls.Button

    Friend WithEvents btnPrintDatatable As System.Windows.Controls.Button

    Friend WithEvents btnExcelDatatable As System.Windows.Controls.Button

    Friend WithEvents btnOK As System.Windows.Controls.Button

    Friend WithEvents btnHelp As System.Windows.Controls.Button

    ''' <summary>
    ''' Set by id 14 with no event attached, so the grid is reached only through this field.
    ''' </summary>
    Friend WithEvents _balanceGrid As System.Windows.Controls.Grid

    Friend WithEvents txtCaptionText As System.Windows.Controls.TextBlock

    Friend WithEvents lblpdfFilepath As System.Windows.Controls.TextBlock

    Friend WithEvents lblPDFfilename As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Tests connectionId with a chain of independent If statements. CType throws
    ''' InvalidCastException if target is not the type expected for that id, so the ids and element
    ''' types in the markup must stay matched to these branches. For example, id 4 stores the
    ''' CheckBox in chkDecimals, subscribes chkDecimals_Click to its Click event, and returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.acc_gl_trial_bal = CType(target, TrialBalancePage)
            AddHandler Me.acc_gl_trial_bal.Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.Page_Loaded)
            AddHandler Me.acc_gl_trial_bal.Unloaded, New System.Windows.RoutedEventHandler(AddressOf Me.Page_UnLoaded)
            Return
        End If
        If (connectionId = 2) Then
            Me.lblAccountYearStart = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 3) Then
            Me.DatePickerTransaction = CType(target, System.Windows.Controls.DatePicker)
            ' SelectedDateChanged needs an EventHandler(Of SelectionChangedEventArgs), not the
            ' RoutedEventHandler used for the other controls, so the handler must accept that
            ' argument type.
            AddHandler Me.DatePickerTransaction.SelectedDateChanged, New System.EventHandler(Of System.Windows.Controls.SelectionChangedEventArgs)(AddressOf Me.DatePickerTransaction_SelectedDateChanged)
            Return
        End If
        If (connectionId = 4) Then
            Me.chkDecimals = CType(target, System.Windows.Controls.CheckBox)
            AddHandler Me.chkDecimals.Click, New System.Windows.RoutedEventHandler(AddressOf Me.chkDecimals_Click)
            Return
        End If
        If (connectionId = 5) Then
            Me.sep1 = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 6) Then
            Me.btnProfitLossPost = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnProfitLossPost.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnProfitLossPost_Click)
            Return
        End If
        If (connectionId = 7) Then
            Me.btnRefresh = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnRefresh.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnRefresh_Click)
            Return
        End If
        If (connectionId = 8) Then
            Me.btnCreatePDF = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnCreatePDF.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnCreatePDF_Click)
            Return
        End If
        If (connectionId = 9) Then
            Me.btnCopyClipBoard = CType(target, System.Windows.Controls.Button)
            ' The field and handler names differ here: btnCopyClipBoard is routed to
            ' btnCopyToClipBoard_Click.
            AddHandler Me.btnCopyClipBoard.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnCopyToClipBoard_Click)
            Return
        End If
        If (connectionId = 10) Then
            Me.btnPrintDatatable = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnPrintDatatable.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnPrintDatatable_Click)
            Return
        End If
        If (connectionId = 11) Then
            Me.btnExcelDatatable = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnExcelDatatable.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnExcelDatatable_Click)
            Return
        End If
        If (connectionId = 12) Then
            Me.btnOK = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnOK.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnOK_Click)
            Return
        End If
        If (connectionId = 13) Then
            Me.btnHelp = CType(target, System.Windows.Controls.Button)
            AddHandler Me.btnHelp.Click, New System.Windows.RoutedEventHandler(AddressOf Me.btnHelp_Click)
            Return
        End If
        If (connectionId = 14) Then
            Me._balanceGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 15) Then
            Me.txtCaptionText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 16) Then
            Me.lblpdfFilepath = CType(target, System.Windows.Controls.TextBlock)
            ' Text blocks 16 and 17 each get their own MouseUp handler. Both share the same
            ' MouseEnter_HyperLinkUnderline and MouseLeave_HyperLinkUnderline handlers, so a
            ' change to those two affects both labels.
            AddHandler Me.lblpdfFilepath.MouseUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.MouseUp_DocumentFilePath)
            AddHandler Me.lblpdfFilepath.MouseEnter, New System.Windows.Input.MouseEventHandler(AddressOf Me.MouseEnter_HyperLinkUnderline)
            AddHandler Me.lblpdfFilepath.MouseLeave, New System.Windows.Input.MouseEventHandler(AddressOf Me.MouseLeave_HyperLinkUnderline)
            Return
        End If
        If (connectionId = 17) Then
            Me.lblPDFfilename = CType(target, System.Windows.Controls.TextBlock)
            AddHandler Me.lblPDFfilename.MouseUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.MouseUp_HyperLinkPDF)
            AddHandler Me.lblPDFfilename.MouseEnter, New System.Windows.Input.MouseEventHandler(AddressOf Me.MouseEnter_HyperLinkUnderline)
            AddHandler Me.lblPDFfilename.MouseLeave, New System.Windows.Input.MouseEventHandler(AddressOf Me.MouseLeave_HyperLinkUnderline)
            Return
        End If
        ' Reached only when connectionId matched none of the seventeen branches above; for
        ' example, id 18 fails every test and lands here.
        Me._contentLoaded = True
    End Sub
End Class
