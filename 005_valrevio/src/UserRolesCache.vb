''' <summary>
''' Maps role IDs to display names, and combo box positions to role IDs. Name returns "User Role Not
''' Found" for any unknown ID. RoleID maps index 0, 1 and 2 to 4, 3 and 2, and throws
''' ArgumentOutOfRangeException for any other index.
''' </summary>
Public Class UserRolesCache


    Public Shared Function Name(ByVal roleid As Integer) As String

        If roleid = 4 Then
            Return "Inventory"
        End If

        If roleid = 3 Then
            Return "Operations"
        End If

        If roleid = 2 Then
            Return "Administrator"
        End If


        Return "User Role Not Found"
    End Function

    Public Shared Function RoleID(ByVal comboIndex As Integer) As Integer
        If comboIndex = 0 Then
            Return 4
        End If

        If comboIndex = 1 Then
            Return 3
        End If

        If comboIndex = 2 Then
            Return 2
        End If

        Throw New ArgumentOutOfRangeException("comboIndex")

    End Function

End Class
