''' <summary>
''' The main window's sign-in rule, apart from the window (MnGpWindow): the user named must be the
''' one row that user_verify (ICompany.verifyUserName) returns, and the password must fit the
''' salted SHA1 hash stored with it (as cmp_userp stores it with Auth.ComputeHash). Then it sets
''' what every later service call reads. A wrong user name or password changes nothing.
''' </summary>
Public NotInheritable Class SignIn
    Public Shared Function Accept(dt As DataTable, password As String) As Boolean
        If dt Is Nothing OrElse dt.Rows.Count <> 1 Then Return False
        Dim row As DataRow = dt.Rows(0)
        ' A user with no password yet (a new database's first user) signs in with an empty one.
        Dim hash As String = row("UserPassword").ToString
        If If(hash = "", password <> "", Not Auth.VerifyHash(password, "SHA1", hash)) Then Return False
        My.Settings.UserID = CInt(row("UserID"))
        My.Settings.UserName = row("UserName").ToString
        My.Settings.RoleID = CInt(row("RoleID"))
        My.Settings.UserLastLogin = row("LastLogin").ToString
        globals1.m_UserS = My.Settings.UserName
        Return True
    End Function
End Class
