Imports ADFinder.Utils

<Collection("Directory")>
Public Class OLEDBConnTests

    Private ReadOnly _dir As DirectoryStandIn

    Public Sub New(dir As DirectoryStandIn)
        _dir = dir
    End Sub

    <Fact>
    Public Sub SearchUserFindsTheUsersOfTheCondition()
        ' Empty account name and password, in line with the fixture's account-less configuration.
        Using conn As New OLEDBConn(_dir.Path, "", "")
            ' The condition uses quoted values and a trailing "*" as a prefix match. The second
            ' argument names the result table, and the rest list the columns to return.
            Dim found As DataTable = conn.SearchUser("department='Sales' and title='Sales*'", "Sales", "cn", "title").Tables("Sales")
            ' With an empty table name the rows land in "SearchTbl". With no columns listed, the
            ' ADsPath column is still returned.
            Dim paths As DataTable = conn.SearchUser("sn='Lee'", "").Tables("SearchTbl")

            Assert.Equal(2, found.Rows.Count)
            Assert.Equal("Sales Manager", found.Select("cn='David Cohen'")(0)("title"))
            Assert.Equal("Sales Representative", found.Select("cn='Tom Baker'")(0)("title"))
            ' The returned ADsPath keeps the host and port of the path the connection was built
            ' with.
            Assert.Equal("LDAP://127.0.0.1:" & _dir.Port & "/CN=Ann Lee,OU=People,DC=corp,DC=example", paths.Rows(0)("ADsPath"))
        End Using
    End Sub

    <Fact>
    Public Sub GetMemberOfDSReadsEachGroupOfAMembershipCycleOnce()
        Dim nav As New ADNavigator(_dir.Path)
        Const Context As Constants.ADSISecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER
        Assert.True(nav.CreateObject("Cycle A", "(ou=Groups)", Constants.ADSIObjectTypes.OBJECT_GROUP, Context, "memberOf=CN=Cycle B,OU=Groups,DC=corp,DC=example"))
        ' Each group is made a member of the other, so following memberOf from either group leads
        ' back to itself.
        Assert.True(nav.CreateObject("Cycle B", "(ou=Groups)", Constants.ADSIObjectTypes.OBJECT_GROUP, Context, "memberOf=CN=Cycle A,OU=Groups,DC=corp,DC=example"))
        Assert.True(nav.AddUser("Test Cycle", "", "(ou=People)", Context, "memberOf=CN=Cycle A,OU=Groups,DC=corp,DC=example"))
        Try
            Using conn As New OLEDBConn(_dir.Path)
                Dim names As New List(Of String)
                For Each row As DataRow In conn.GetMemberOfDS("Test Cycle").Tables("UsersTbl").Rows
                    names.Add(CStr(row("cn")))
                Next
                ' GetMemberOfDS must skip groups it has already read or it would loop forever. The
                ' user row comes first, then each group of the cycle exactly once, in the order
                ' reached.
                Assert.Equal({"Test Cycle", "Cycle A", "Cycle B"}, names)
            End Using
        Finally
            ' DeleteUser is used for the groups as well. Cleaning up in Finally keeps the cycle
            ' out of the shared directory for later tests.
            nav.DeleteUser("(cn=Test Cycle)", Context)
            nav.DeleteUser("(cn=Cycle A)", Context)
            nav.DeleteUser("(cn=Cycle B)", Context)
        End Try
    End Sub

    <Fact>
    Public Sub GetAllUsersListsUsersAndContacts()
        Using conn As New OLEDBConn(_dir.Path)
            Dim users As DataTable = conn.GetAllUsers()

            ' GetAllUsers returns one table covering both users and contacts.
            Assert.Equal("Supplier Relations", users.Select("cn='Olivia Martin'")(0)("department"))
            Assert.Equal("+1 555 0101", users.Select("cn='Sarah Connor'")(0)("telephoneNumber"))
            ' An attribute the entry lacks comes back as DBNull, not as an empty string.
            Assert.Equal(DBNull.Value, users.Select("cn='Ahmed Hassan'")(0)("mobile"))
        End Using
    End Sub

End Class
