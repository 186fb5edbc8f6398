Option Compare Text
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports additional_functions_contr
Imports DataLayerStore
Public Class db_util
    Private Function install(ByVal filepath As String) As Boolean
        Try
            Dim processCurr As System.Diagnostics.Process
            Dim StartInfo As String = " /passive"
            processCurr = System.Diagnostics.Process.Start(filepath, StartInfo)
            processCurr.WaitForExit()
            Dim intStatus As Integer = 0
            intStatus = processCurr.ExitCode
            If intStatus <> 0 Then Return False
        Catch ex As Exception
            Dim str As String = " Error  - Unable to install " & settingsDL.dbType()
            ErrorLog.WriteMsg(str, ex, True)
            Return False
        End Try
        Return True
    End Function

    'make sure we have a service (sql or maria) if so then start
    Public Shared Function IsServiceInstalled1() As Integer
        If settingsDL.dbType = "localDB" Then
            Return True
        End If
        Try
            ' get service
            Dim serviceController As New ServiceController(settingsDL.ServiceName(), My.Computer.Name)
            ' try to get servicestatus
            If serviceController Is Nothing Then
                Return 0
            End If
            '' service found
            If serviceController.Status <> ServiceControllerStatus.Running Then
                ' Start service 
                serviceController.Start()
                ' now wait a bit, at most two minutes: a service still not running then throws a
                ' TimeoutException and is reported as not started below
                serviceController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(2))
            End If
        Catch ex As Exception
            Dim str As String = " Error  - Unable to start " & settingsDL.dbType()
            ErrorLog.WriteMsg(str, ex, True)
            Return 0
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Determines the bServer Mode (Stand-Alone [localDB], Multi-User [SQL Express] or Enterprise [SQL Server])
    ''' </summary>
    ''' <returns>Returns True of the InstanceType is SQL Express or SQL Server</returns>
    ''' <remarks></remarks>
    Public Shared Function serviceMode() As Boolean
        If (settingsDL.dbType = "localDB") Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Shared Function haslocalDB()
        Dim localDB_installed_key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0")
        If localDB_installed_key Is Nothing Then
            Return False
        Else
            localDB_installed_key.Close()
            Return True
        End If
    End Function
End Class
