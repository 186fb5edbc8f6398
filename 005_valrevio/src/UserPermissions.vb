' Permission gates that read RoleID from the application settings, where 2 is the role
' UserRolesCache calls Administrator and 4 the one it calls Inventory. The ...Update gates show
' one shared denial box, titled with the account name, and return False for any role other than 2,
' so callers can simply abandon the action. isAdministrator, isInventory and
' NavigateCompanyAdministration answer without any message. PermissionDenied shows the same box
' for callers that make their own checks.
Imports System.Windows
Imports valrevio.My


Public Class UserPermissions

    ''' <summary>
    ''' This text is shared by every gate that shows a message and by PermissionDenied, so changing
    ''' it changes all of those denials.
    ''' </summary>
    Private Shared msg As String = "You do not have permission for this action"

    Public Shared Function CompanySettingsUpdate() As Boolean

        If Settings.RoleID <> 2 Then

            MessageBox.Show(msg, Settings.AccountName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Return False

        End If

        Return True

    End Function

    Public Shared Function CurrencySettingsUpdate() As Boolean

        If Settings.RoleID <> 2 Then

            MessageBox.Show(msg, Settings.AccountName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Return False

        End If

        Return True

    End Function


    Public Shared Function TaxSettingsUpdate() As Boolean

        If Settings.RoleID <> 2 Then

            MessageBox.Show(msg, Settings.AccountName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Uses the same role 2 test as the Update gates but shows no message box.
    ''' </summary>
    Public Shared Function isAdministrator() As Boolean

        If Settings.RoleID <> 2 Then
            Return False
        End If

        Return True

    End Function

    Public Shared Function isInventory() As Boolean

        ' Only role 4 passes, so an Administrator (role 2) gets False here. This is not a check
        ' for "at least Inventory".
        If Settings.RoleID = 4 Then
            Return True
        End If

        Return False

    End Function


    Public Shared Function UserSettingsUpdate() As Boolean

        If Settings.RoleID <> 2 Then
            MessageBox.Show(msg, Settings.AccountName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Return False
        End If

        Return True


    End Function

    Public Shared Function BankAndGLUpdates() As Boolean


        If Settings.RoleID <> 2 Then

            MessageBox.Show(msg, Settings.AccountName, MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Return False

        End If

        Return True

    End Function

    Public Shared Function NavigateCompanyAdministration() As Boolean

        ' Same test as isAdministrator, made through the fully qualified My.Settings.
        If My.Settings.RoleID <> 2 Then
            Return False
        End If

        Return True

    End Function

    Public Shared Sub PermissionDenied()

        MessageBox.Show(msg, Settings.AccountName, MessageBoxButton.OK, MessageBoxImage.Asterisk)

    End Sub

End Class
