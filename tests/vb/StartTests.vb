Imports System.Reflection
Imports System.ServiceModel
Imports Xunit
Imports valrevio

' The start: the channel factories of globals1..5 reach the service through Client, and the main
' window signs the user in through SignIn.
Public Class StartTests

    <Fact>
    Public Sub ServerReachesItsOwnServiceThroughThePipe()
        ' Expects the default settings to make this machine the server, so the tests that follow
        ' start from that state.
        Assert.True(valrevio.My.MySettings.Default.isServer)
        Dim binding = Assert.IsType(Of NetNamedPipeBinding)(Client.Binding)
        ' MaxReceivedMessageSize is a Long, so it is narrowed to compare with Integer.MaxValue,
        ' the limit the pipe binding is expected to carry alongside the reader quota's array
        ' length.
        Assert.Equal(Integer.MaxValue, CInt(binding.MaxReceivedMessageSize))
        Assert.Equal(Integer.MaxValue, binding.ReaderQuotas.MaxArrayLength)
        Assert.Equal(New Uri("net.pipe://localhost/"), Client.EndpointAddress.Uri)
        Assert.Equal(Client.EndpointAddress.Uri, globals1.ChannelFactoryC.Endpoint.Address.Uri)
    End Sub

    <Fact>
    Public Sub OtherMachineReachesTheServerAtTheSetUpAddressAndPort()
        Dim s = valrevio.My.MySettings.Default
        ' These are the shared default settings, so the Finally block's Reload puts them back for
        ' the other tests.
        s.isServer = False
        s.ipAddress = "server1"
        s.Port = 8123
        Try
            Dim binding = Assert.IsType(Of BasicHttpBinding)(Client.Binding)
            Assert.Equal(Integer.MaxValue, CInt(binding.MaxReceivedMessageSize))
            Assert.Equal(New Uri("http://server1:8123/"), Client.EndpointAddress.Uri)
        Finally
            s.Reload()
        End Try
    End Sub

    ''' <summary>
    ''' The hash is taken as Object so that DBNull.Value can stand for a user who has no password.
    ''' </summary>
    Private Shared Function userVerifyRow(hash As Object) As DataTable
        ' The row user_verify returns for a user.
        Dim dt As New DataTable
        dt.Columns.Add("UserID", GetType(Integer))
        dt.Columns.Add("UserName", GetType(String))
        dt.Columns.Add("UserPassword", GetType(String))
        dt.Columns.Add("RoleID", GetType(Integer))
        dt.Columns.Add("LastLogin", GetType(Date))
        dt.Rows.Add(7, "ann", hash, 3, New Date(2024, 5, 1))
        Return dt
    End Function

    <Fact>
    Public Sub RightPasswordSignsTheUserIn()
        Dim s = valrevio.My.MySettings.Default
        Try
            ' The stored hash is made by Auth.ComputeHash from the same password, so Accept has to
            ' check the typed password against that hash.
            Assert.True(SignIn.Accept(userVerifyRow(Auth.ComputeHash("secret1", "SHA1", Nothing)), "secret1"))
            Assert.Equal(7, s.UserID)
            Assert.Equal("ann", s.UserName)
            Assert.Equal(3, s.RoleID)
            ' The last login is stored as text through Date.ToString, so both sides use the same
            ' culture format.
            Assert.Equal(New Date(2024, 5, 1).ToString, s.UserLastLogin)
            Assert.Equal("ann", globals1.m_UserS)
        Finally
            s.Reload()
            ' m_UserS is not a setting, so Reload leaves it alone and it is cleared here by hand.
            globals1.m_UserS = ""
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasswordOrUnknownUserIsRefusedAndChangesNothing()
        Dim s = valrevio.My.MySettings.Default
        Assert.False(SignIn.Accept(userVerifyRow(Auth.ComputeHash("secret1", "SHA1", Nothing)), "secret2"))
        ' DataTable.Clone copies the columns but no rows, so this empty table stands for an
        ' unknown user.
        Assert.False(SignIn.Accept(userVerifyRow(Auth.ComputeHash("secret1", "SHA1", Nothing)).Clone, "secret1"))
        ' No Reload is needed here because both refusals are expected to leave UserID and UserName
        ' at their defaults of 0 and "".
        Assert.Equal(0, s.UserID)
        Assert.Equal("", s.UserName)
    End Sub

    <Fact>
    Public Sub PasswordHashRefusesAnUnnamedAlgorithm()
        Assert.Throws(Of ArgumentException)(Function() Auth.ComputeHash("secret1", Nothing, Nothing))
        ' VerifyHash is expected to throw for MD5, even on a valid SHA1 hash, rather than return
        ' False.
        Assert.Throws(Of ArgumentException)(Function() Auth.VerifyHash("secret1", "MD5", Auth.ComputeHash("secret1", "SHA1", Nothing)))
    End Sub

    <Fact>
    Public Sub UserWithoutPasswordSignsInWithAnEmptyOneOnly()
        Dim s = valrevio.My.MySettings.Default
        Try
            Assert.False(SignIn.Accept(userVerifyRow(DBNull.Value), "secret1"))
            Assert.Equal(0, s.UserID)
            ' With no stored hash, only an empty password is accepted, and only then are the
            ' user's values written.
            Assert.True(SignIn.Accept(userVerifyRow(DBNull.Value), ""))
            Assert.Equal(7, s.UserID)
        Finally
            s.Reload()
            globals1.m_UserS = ""
        End Try
    End Sub

    <Fact>
    Public Sub InstallerThatExitsWithAFailureCodeIsNotReportedInstalled()
        ' The database server's installer runs and exits with 1, a failure.
        Dim install = GetType(db_util).GetMethod("install", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' install is private, so it is reached through reflection, and /bin/false always exits
        ' with 1.
        Assert.False(CBool(install.Invoke(New db_util, {"/bin/false"})))
    End Sub

    <Fact>
    Public Sub RoleComboWithNoChoiceGivesNoRole()
        ' The role combo with nothing chosen (-1) must not stand for the Administrator role.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() UserRolesCache.RoleID(-1))
    End Sub

    <Fact>
    Public Sub CaptionIsTheCompanysLabelElseTheDefault()
        ' The Custom Labels tab's rows as CustomLabelsLoad returns them, once loaded.
        Dim labels As New DataTable
        labels.Columns.Add("Code")
        labels.Columns.Add("DefaultLabel")
        labels.Columns.Add("CustomLabel")
        labels.Rows.Add("ShipCharge", "Shipping Charge", "Freight")
        labels.Rows.Add("ShipMethod", "Ship Method", DBNull.Value)
        ' Putting the labels under dtCustomLabels in the "Strings" cache lets CLabels read them
        ' without loading them.
        Dim cache = Microsoft.Practices.EnterpriseLibrary.Caching.CacheFactory.GetCacheManager("Strings")
        cache.Add("dtCustomLabels", labels)
        Try
            ' A custom label wins, a DBNull custom label falls back to its default, and ShipPacks
            ' has no row yet is expected to give "Packs".
            Assert.Equal("Freight", CLabels.ShipCharge)
            Assert.Equal("Ship Method", CLabels.ShipMethod)
            Assert.Equal("Packs", CLabels.ShipPacks)
        Finally
            ' The labels are removed so that no later test finds them already cached.
            cache.Remove("dtCustomLabels")
        End Try
    End Sub
End Class
