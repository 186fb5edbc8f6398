Option Compare Text
Imports System.Management
Imports Microsoft.Win32
Imports additional_functions_contr

Public Class sql_prereq
    Private instanceName As String = String.Empty                  ' SQL instance name
    Private serviceName As String = String.Empty                   ' SQL service name (useful for default instance)
    Private version As String = String.Empty                       ' SQL version
    Private edition As String = String.Empty                       ' SQL edition
    Private m_SQLExpressUpgrade As Boolean = False

    Public Sub New()

    End Sub
    Public Function install(ByVal filepath As String) As Integer
        Try
            Dim args As String = "/ACTION=Install /FEATURES=SQLEngine /INSTANCENAME=SQLEXPRESS /Q /HIDECONSOLE /SQLSVCACCOUNT=""NT AUTHORITY\NETWORK SERVICE"" /SQLSYSADMINACCOUNTS=""BUILTIN\Administrators"" /SQLSVCSTARTUPTYPE=Automatic /IACCEPTSQLSERVERLICENSETERMS"
            Dim processCurr As System.Diagnostics.Process = System.Diagnostics.Process.Start(filepath, args)
            While (Not processCurr.WaitForExit(1000))
                ' Should've used Async methods. Too late now.
                processCurr.Refresh()
            End While
            Return processCurr.ExitCode
        Catch ex As Management.ManagementException
            ErrorLog.WriteMsg("SQL Install Exception = 2", ex, True)
            Return 1
        End Try
    End Function
    Public Function upgrade(ByVal filepath As String) As Integer
        Try
            Dim args As String = "/ACTION=Upgrade /INSTANCENAME=SQLEXPRESS /Q /HIDECONSOLE /IAcceptSQLServerLicenseTerms"
            Dim processCurr As System.Diagnostics.Process = System.Diagnostics.Process.Start(filepath, args)
            While (Not processCurr.WaitForExit(1000))
                ' Should've used Async methods. Too late now.
                processCurr.Refresh()
            End While
            Return processCurr.ExitCode
        Catch ex As Management.ManagementException
            ErrorLog.WriteMsg("SQL Install Exception = 2", ex, True)
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Enumerates SQL Server Instances present in the current system.  Call this before calling the 
    ''' IsSQLExpressInstalled() Method.
    ''' </summary>
    ''' <returns>True, if Sql Express is Installed. Else, false.</returns>
    ''' <remarks></remarks>
    Public Function EnumerateSQLExpressInstances() As Boolean
        ' Get the namespace to proceed first
        Dim wmiNamespace As String = GetCorrectWmiNamespace()
        Dim ret As Boolean = True
        If String.Equals(wmiNamespace, String.Empty) Then
            Return False
        End If
        ' construct the query and proceed
        Dim query As String = String.Format("select * from SqlServiceAdvancedProperty where SQLServiceType = 1 and PropertyName = '" & "instanceID" & "'")
        Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher
        searcher.Scope = New ManagementScope(wmiNamespace)   ' Namespace
        searcher.Query = New ObjectQuery(query)
        If (searcher.Get.Count = 0) Then
            Return False
        End If
        ret = True
        For Each wmiObj As System.Management.ManagementObject In searcher.Get
            ret = False
            serviceName = wmiObj("ServiceName").ToString
            instanceName = GetInstanceNameFromServiceName(serviceName)
            version = GetWmiPropertyValueForEngineService(serviceName, wmiNamespace, "Version")
            edition = GetWmiPropertyValueForEngineService(serviceName, wmiNamespace, "SKUNAME")
            If instanceName = "SQLEXPRESS" Then
                ret = True
                If version < "11.0.3000.00" Then
                    m_SQLExpressUpgrade = True
                    Exit For
                End If
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Gets the correct WMI Namespace for SQL server by checking the ComputerManagement*
    ''' namespaces present under root\Microsoft\SqlServer namespaces
    ''' </summary>
    ''' <returns>the WMI Namespace, or, String.Empty in case of error, or, no namespace found</returns>
    ''' <remarks></remarks>
    Public Function GetCorrectWmiNamespace() As String
        Dim wmiNamespace As String = "root\Microsoft\SqlServer"
        Dim lstNames As New Generic.List(Of String)
        Try
            ' find all ComputerManagement* names under "root\Microsoft\SqlServer namespace
            Dim rootNameSpace As ManagementClass = New ManagementClass
            rootNameSpace.Scope = New ManagementScope(wmiNamespace)
            rootNameSpace.Path = New ManagementPath("__namespace")
            For Each wmiInstance As ManagementObject In rootNameSpace.GetInstances
                lstNames.Add(wmiInstance("Name").ToString)
            Next
        Catch ex As Management.ManagementException
            ErrorLog.WriteMsg("SQL Install Exception = 1", ex, True)
        End Try
        If lstNames.Count > 0 Then
            If lstNames.Contains("ComputerManagement11") Then
                wmiNamespace &= "\ComputerManagement11"
            ElseIf lstNames.Contains("ComputerManagement10") Then
                wmiNamespace &= "\ComputerManagement10"
            ElseIf lstNames.Contains("ComputerManagement") Then
                wmiNamespace &= "\ComputerManagement"
            Else
                wmiNamespace = String.Empty
            End If
        End If
        Return wmiNamespace
    End Function
    ''' <summary>
    ''' Gets the Instance Name from a specified service name
    ''' </summary>
    ''' <param name="serviceName">Name of the service</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInstanceNameFromServiceName(ByVal serviceName As String) As String
        If Not String.IsNullOrEmpty(serviceName) Then
            If (String.Equals(serviceName, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase)) Then
                ' You got a default instance name here
                Return serviceName
            Else
                Return serviceName.Substring(serviceName.IndexOf("$"c) + 1, serviceName.Length - serviceName.IndexOf("$"c) - 1)
            End If
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Gets the WMI Property Value for a SQL Sever Engine Parameter
    ''' </summary>
    ''' <param name="serviceName">Name of the SQL Service</param>
    ''' <param name="wmiNamespace">Correct WMI namespace of present SQL Server version</param>
    ''' <param name="propertyName">Property Name (Like 'Version', 'SkuName' etc)</param>
    ''' <returns>String containing the PropertyValue. String.Empty if an error occurs</returns>
    ''' <remarks></remarks>
    Public Function GetWmiPropertyValueForEngineService(ByVal serviceName As String, ByVal wmiNamespace As String, ByVal propertyName As String) As String
        Dim retVal As String = String.Empty
        Dim query As String = String.Format("select * from SqlServiceAdvancedProperty where SQLServiceType = 1 and PropertyName = '{0}' and ServiceName = '{1}'", propertyName, serviceName)
        Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher
        searcher.Scope = New ManagementScope(wmiNamespace)   ' Namespace
        searcher.Query = New ObjectQuery(query)
        For Each wmiObj As System.Management.ManagementObject In searcher.Get
            retVal = wmiObj("PropertyStrValue").ToString
        Next
        Return retVal
    End Function


End Class
