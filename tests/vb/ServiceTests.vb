Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports Xunit
Imports gartara
Imports gartara.serviceDataContracts

' Mono's settings provider loads a settings class's values without a lock: the test classes that
' reach dl_sp1's My.Settings run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service as the program hosts it: DataLayerStore.ServiceType1 in a ServiceHost with one
''' endpoint per contract, called through ChannelFactory channels. The connection string points at
''' a port on this machine where nothing listens, so each data operation takes its own error path.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    Private ReadOnly logRoot As String = Path.Combine(Path.GetTempPath(), "dlsp1_tests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim logDir As String = Path.Combine(logRoot, "log")
        Directory.CreateDirectory(logDir)
        ' dl_sp1's My.Settings is Friend: its values are set in memory here and never saved.
        Dim settings = CType(GetType(dl_sp1.ErrorLog).Assembly.GetType("dl_sp1.My.MySettings") _
                       .GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        settings("connectionString") = "Data Source=127.0.0.1,1;Initial Catalog=test;Integrated Security=True;Connect Timeout=1"
        settings("errorLogPath") = logDir
        settings("ShowErrorMsgBox") = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(logRoot, True)
    End Sub

    ''' <summary>ErrorLog joins errorLogPath and the file name with "\": on Linux the file lands
    ''' beside the folder, on Windows inside it.</summary>
    Private Function LogText() As String
        Return String.Concat(Directory.GetFiles(logRoot, "*ErrorLog_*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    Private Shared Function Channel(Of T)(binding As BasicHttpBinding, address As String) As T
        Return New ChannelFactory(Of T)(binding, New EndpointAddress(address)).CreateChannel()
    End Function

    <Fact>
    Public Sub HostedContractsReachTheDataLayerAndItsErrorPath()
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim address As String = "http://localhost:" & CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim binding As New BasicHttpBinding With {.MaxReceivedMessageSize = Int32.MaxValue}
        Dim host As New ServiceHost(GetType(DataLayerStore.ServiceType1))
        For Each contract In {GetType(IAccounts), GetType(IAccountsJ), GetType(ICompany), GetType(ISales), GetType(IOperations)}
            host.AddServiceEndpoint(contract, binding, address)
        Next
        host.Open()
        Try
            Dim gl As New glData With {.fromDate = New Date(2024, 1, 1), .tillDate = New Date(2024, 1, 31)}
            Assert.Equal(0, Channel(Of IAccounts)(binding, address).glDefaultsLoad(1, "user").Tables.Count)
            Assert.Equal(0, Channel(Of IAccountsJ)(binding, address).sjloadOSAccounts(0, 1, "user").Rows.Count)
            Assert.Equal(0, Channel(Of ICompany)(binding, address).getCurrencies(1, "user").Tables.Count)
            Assert.Equal(0, CInt(Channel(Of ICompany)(binding, address).PlantDelete(7, 1, "user")))
            Dim sales As ISales = Channel(Of ISales)(binding, address)
            Assert.Equal(0, sales.CustomerDelete(7, 1, "user"))
            Assert.Equal(0, sales.AutoPayUnpostedPrePayments("Prepayments", 1, "user"))
            Dim orders As DataTable = Channel(Of IOperations)(binding, address).loadCurrentOrders("", 1, 0, "buildbuy", 0, gl, "", 1, "user")
            Assert.Equal("nodata", orders.TableName)
            Assert.Equal(0, orders.Rows.Count)
        Finally
            host.Close()
        End Try

        Dim log As String = LogText()
        For Each entry In {"GlAccDB , Error  6", "SJ , Error 8", "curDB , Error 1", "PlantSetUpDB , DB Error 5", "cuAdminDB - Error 3", "oeDB , Error 2-1", "PlnReportsDB , Error 10"}
            Assert.Contains(entry, log)
        Next
    End Sub

    <Fact>
    Public Sub PlanningWeeksRunMondayToSunday()
        Dim weekEnd1 As Date = New Date(2024, 5, 15, 10, 30, 0) ' a Wednesday
        Dim week2Start, week2End As Date
        dl_sp1.PlnReportsDB.setRequiredByDates(weekEnd1, week2Start, week2End)
        Assert.Equal(New Date(2024, 5, 19, 23, 59, 59, 999), weekEnd1)
        Assert.Equal(New Date(2024, 5, 20), week2Start)
        Assert.Equal(New Date(2024, 5, 26, 23, 59, 59, 999), week2End)

        weekEnd1 = New Date(2024, 5, 19, 8, 0, 0) ' a Sunday ends its own week
        dl_sp1.PlnReportsDB.setRequiredByDates(weekEnd1, week2Start, week2End)
        Assert.Equal(New Date(2024, 5, 19, 23, 59, 59, 999), weekEnd1)
        Assert.Equal(New Date(2024, 5, 20), week2Start)
    End Sub

    <Fact>
    Public Sub GraphTablesSeedSevenDaysOrSixMonths()
        Dim days As String = dl_sp1.oeDB.GraphTableSelect("7Day", "Qty int")
        Assert.Contains("MthDay tinyint,Qty int)", days)
        Assert.Contains("@Ctr < 7", days)
        Assert.Contains("DateAdd(dd,-1,@fromdateTemp)", days)

        Dim months As String = dl_sp1.oeDB.GraphTableSelect("6Month", "Qty int")
        Assert.Contains("@Ctr < 6", months)
        Assert.Contains("DateAdd(m,-1,@fromdateTemp)", months)

        Assert.Equal("", dl_sp1.oeDB.GraphTableSelect("Year", "Qty int"))
    End Sub
End Class
