' Saves the database backup options and backup schedule as string values under one per-user
' registry key. Each method opens that key for writing and, if it is absent, builds the key chain
' beneath HKCU\Software before writing the same values. Booleans and integers are stored in their
' text form, so True is saved as "True" and 3 as "3". Any exception is rethrown to the caller.
Imports Microsoft.Win32

Public Class settingsDB2


    Public Shared Sub SaveBackupOptions(ByVal strC As String, ByVal strC2 As String, ByVal action As Boolean)

        Try

            ' OpenSubKey returns Nothing when the key does not exist, which sends control to the
            ' branch that creates it.
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\database_backup", True)

            If Not key Is Nothing Then
                key.SetValue("settings1", strC)
                key.SetValue("settings2", strC2)
                key.SetValue("set99", action.ToString)
                key.Close()

            Else
                Dim Key1 As RegistryKey
                Dim key2 As RegistryKey
                Dim key3 As RegistryKey
                ' CreateSubKey opens a subkey that already exists or creates it, so this works
                ' whether or not only the parent is missing.
                key3 = Registry.CurrentUser.OpenSubKey("Software", True)
                key2 = key3.CreateSubKey("Beltevex")
                Key1 = key2.CreateSubKey("database_backup")

                Key1.SetValue("settings1", strC)
                Key1.SetValue("settings2", strC2)
                Key1.SetValue("set99", action.ToString)
                Key1.Close()
                key2.Close()
                key3.Close()
            End If

        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace, so callers must handle
            ' registry errors such as denied access.
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' The integers are stored as strings, so a reader must parse values like bkFrequency back into
    ''' numbers.
    ''' </summary>
    Public Shared Sub SaveBackupSchedule(ByVal filepath As String, ByVal autoBk As Boolean, ByVal bkFreQuency As Integer, ByVal bkTime As Integer, ByVal bkOldFiles As Integer)

        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\database_backup", True)

            If Not key Is Nothing Then
                key.SetValue("filepathbk", filepath)
                key.SetValue("autoBk", autoBk.ToString)
                key.SetValue("bkFrequency", bkFreQuency.ToString)
                key.SetValue("bkTime", bkTime.ToString)
                key.SetValue("bkOldFiles", bkOldFiles.ToString)
                key.Close()

            Else
                Dim Key1 As RegistryKey
                Dim key2 As RegistryKey
                Dim key3 As RegistryKey
                key3 = Registry.CurrentUser.OpenSubKey("Software", True)
                key2 = key3.CreateSubKey("Beltevex")
                Key1 = key2.CreateSubKey("database_backup")

                Key1.SetValue("filepathbk", filepath)
                Key1.SetValue("autoBk", autoBk.ToString)
                Key1.SetValue("bkFrequency", bkFreQuency.ToString)
                Key1.SetValue("bkTime", bkTime.ToString)
                Key1.SetValue("bkOldFiles", bkOldFiles.ToString)
                Key1.Close()
                key2.Close()
                key3.Close()
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class
