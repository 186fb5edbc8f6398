Imports Obmevel.Utils
Imports Obmevel.PDF
Imports System
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Management
Imports gartara
Imports gartara.ReportEnums
Imports System.Globalization
Imports System.Windows.Markup
Imports System.Drawing.Printing
Imports System.Diagnostics
Imports System.ServiceModel

Class Application
    ''' <summary>
    ''' Field initializers run before the constructor body, so this flag is already loaded when New
    ''' decides whether to start the service.
    ''' </summary>
    Private isServer As Boolean = My.Settings.isServer
    Private currentUser As String
    ''' <summary>
    ''' Shared so StopService can reach the host from anywhere in the application; it stays Nothing
    ''' on clients that are not servers.
    ''' </summary>
    Friend Shared host As ServiceHost = Nothing
    Public Sub New()
        ' Sets the language of every element to the current culture, so bound dates and numbers
        ' use local formats; this must run before any element is created.
        FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))
        If isServer Then
            startService()
        End If
    End Sub

    ''' <summary>
    ''' All endpoints have to be added before Open; if Open fails, the application keeps running but
    ''' saves single-user mode, so the next start adds only the named-pipe endpoint.
    ''' </summary>
    Private Sub startService()
        ' Create a ServiceHost instance
        host = New ServiceHost(GetType(DataLayerStore.ServiceType1))

        setNetNamedPipeBinding()
        If My.Settings.isMultiUser Then
            setHttpBinding()
        End If

        Try
            ' Open the ServiceHost to start listening.
            host.Open()
        Catch ex As Exception
            Dim Msg As String = "Unable to start service and changing to single user mode. Restart application to retry. "
            MessageBox.Show(Msg & ex.Message)
            ErrorLog.WriteMsg(Msg, ex, True)
            My.Settings.isMultiUser = False
            My.Settings.Save()
        End Try
    End Sub
    ''' <summary>
    ''' A faulted host cannot be closed cleanly and is aborted; a host that is already closed is
    ''' left alone. It expects host to have been created by startService.
    ''' </summary>
    Friend Shared Sub StopService()
        ' Close the ServiceHostBase to shutdown the service.
        If host.State = CommunicationState.Faulted Then
            host.Abort()
        ElseIf host.State <> CommunicationState.Closed Then
            host.Close()
        End If
    End Sub
    ''' <summary>
    ''' Every size and reader quota is raised to the maximum so that large tables can pass in one
    ''' message; the five contracts share a single address built from the Port setting.
    ''' </summary>
    Private Sub setHttpBinding()
        Dim myHttpBinding As New BasicHttpBinding()
        myHttpBinding.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard
        myHttpBinding.MaxBufferPoolSize = Int32.MaxValue
        myHttpBinding.MaxBufferSize = Int32.MaxValue
        myHttpBinding.MaxReceivedMessageSize = Int32.MaxValue
        myHttpBinding.ReaderQuotas.MaxDepth = Int32.MaxValue
        myHttpBinding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
        myHttpBinding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
        myHttpBinding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
        myHttpBinding.ReaderQuotas.MaxNameTableCharCount = Int32.MaxValue
        myHttpBinding.Security.Mode = BasicHttpSecurityMode.None
        Dim port As String = "http://" & "localhost" + ":" + My.Settings.Port.ToString
        If host IsNot Nothing Then
            host.AddServiceEndpoint(GetType(IAccounts), myHttpBinding, port)
            host.AddServiceEndpoint(GetType(IAccountsJ), myHttpBinding, port)
            host.AddServiceEndpoint(GetType(ICompany), myHttpBinding, port)
            host.AddServiceEndpoint(GetType(ISales), myHttpBinding, port)
            host.AddServiceEndpoint(GetType(IOperations), myHttpBinding, port)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same quotas as the HTTP binding, allows at most 10 connections and serves all five
    ''' contracts at one local pipe address.
    ''' </summary>
    Private Sub setNetNamedPipeBinding()
        Dim pipeBinding As New NetNamedPipeBinding()
        pipeBinding.HostNameComparisonMode = HostNameComparisonMode.StrongWildcard
        pipeBinding.MaxBufferPoolSize = Int32.MaxValue
        pipeBinding.MaxBufferSize = Int32.MaxValue
        pipeBinding.MaxReceivedMessageSize = Int32.MaxValue
        pipeBinding.ReaderQuotas.MaxDepth = Int32.MaxValue
        pipeBinding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
        pipeBinding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
        pipeBinding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
        pipeBinding.ReaderQuotas.MaxNameTableCharCount = Int32.MaxValue
        pipeBinding.TransactionFlow = False
        pipeBinding.MaxConnections = 10
        Dim port As String = "net.pipe://localhost/"
        If host IsNot Nothing Then
            host.AddServiceEndpoint(GetType(IAccounts), pipeBinding, port)
            host.AddServiceEndpoint(GetType(IAccountsJ), pipeBinding, port)
            host.AddServiceEndpoint(GetType(ICompany), pipeBinding, port)
            host.AddServiceEndpoint(GetType(ISales), pipeBinding, port)
            host.AddServiceEndpoint(GetType(IOperations), pipeBinding, port)
        End If
    End Sub

    ''' <summary>
    ''' A class handler covers every DatePicker in the application, including pickers created later,
    ''' with no per-control wiring.
    ''' </summary>
    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        EventManager.RegisterClassHandler(GetType(DatePicker), DatePicker.PreviewKeyDownEvent, New KeyEventHandler(AddressOf DatePicker_PreviewKeyDown))
    End Sub

    Private Sub DatePicker_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim picker As DatePicker = TryCast(sender, DatePicker)
        If picker Is Nothing Then
            Return
        End If

        ' Ctrl+D sets today even when no date is chosen yet; the modifier check is exact, so
        ' Ctrl+Shift+D is not caught.
        If e.Key = Key.D AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            picker.SetValue(DatePicker.SelectedDateProperty, DateTime.Today)
            Return
        End If

        If Not picker.SelectedDate.HasValue Then
            Return
        End If

        ' The arrow keys step one day from the current date, for example from the 10th to the 11th
        ' with Right; with no date chosen they fall through to the picker's normal handling.
        Dim selectedDate As DateTime = picker.SelectedDate.Value
        If e.Key = Key.Right Then
            e.Handled = True
            picker.SetValue(DatePicker.SelectedDateProperty, selectedDate.AddDays(1))
        ElseIf e.Key = Key.Left Then
            e.Handled = True
            picker.SetValue(DatePicker.SelectedDateProperty, selectedDate.AddDays(-1))
        End If
    End Sub
    ''' <summary>
    ''' Shows the message and the inner exception text, logs the full exception, then marks it
    ''' handled so the application keeps running.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        Dim eMsg As String = ""
        Dim StackTrace As String = ""
        If e.Exception IsNot Nothing Then
            If e.Exception.Message IsNot Nothing Then
                eMsg = e.Exception.Message
            End If
            If e.Exception.InnerException IsNot Nothing Then
                StackTrace = e.Exception.InnerException.ToString
            End If
        End If
        MessageBox.Show("Application Unhandled Error" & eMsg.ToString & "; " & StackTrace, "", MessageBoxButton.OK)
        ErrorLog.WriteMsg("Application Unhandled Error", e.Exception, True)
        e.Handled = True
    End Sub
    Private Sub Application_NavigationFailed(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationFailedEventArgs)
        MessageBox.Show("Application Navigation to " & e.Uri.ToString & " failed")
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Only a server created the host, so only a server shuts it down on exit.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As System.Object, ByVal e As System.Windows.ExitEventArgs)
        If isServer Then
            StopService()
        End If
    End Sub
    ''' <summary>
    ''' Opens the main window at 800 by 500.
    ''' </summary>
    Private Sub Application_startUp(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs)
        Dim nextwin As New MnGpWindow
        nextwin.Height = 500 : nextwin.Width = 800
        nextwin.Show()
    End Sub
    ''' <summary>
    ''' Reserves the HTTP port for the well-known everyone group, translated to a local account
    ''' name; runas with shell execute asks for elevation, and any failure, including a declined
    ''' prompt, is ignored with no wait for netsh to finish.
    ''' </summary>
    Private Sub run_netshforHTTPconfigure()
        Try
            Dim SID As String = New System.Security.Principal.SecurityIdentifier("S-1-1-0").Translate(GetType(System.Security.Principal.NTAccount)).ToString
            Dim st As String = "http add urlacl url=http://+:" + My.Settings.Port.ToString + "/ user=\" + SID
            Dim procStartInfo = New ProcessStartInfo("netsh", st)
            procStartInfo.Verb = "runas"
            ' Do you want to show a console window?
            procStartInfo.RedirectStandardOutput = False
            procStartInfo.CreateNoWindow = True
            procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            procStartInfo.UseShellExecute = True
            Process.Start(procStartInfo)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Removes that same port reservation, with the same elevation and silent failure handling.
    ''' </summary>
    Private Sub run_netshforHTTPconfigureDelete()
        Try
            Dim st As String = "http delete urlacl url=http://+:" + My.Settings.Port.ToString + "/"
            Dim procStartInfo = New ProcessStartInfo("netsh", st)
            procStartInfo.Verb = "runas"
            ' Do you want to show a console window?
            procStartInfo.RedirectStandardOutput = False
            procStartInfo.CreateNoWindow = True
            procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            procStartInfo.UseShellExecute = True
            Process.Start(procStartInfo)
        Catch
        End Try
    End Sub
End Class
