Imports ADFinder.Utils

<Collection("Directory")>
Public Class OLEDBConnTests

    Private ReadOnly _dir As DirectoryStandIn

    Public Sub New(dir As DirectoryStandIn)
        _dir = dir
    End Sub

    <Fact>
    Public Sub SearchUserFindsTheUsersOfTheCondition()
        Using conn As New OLEDBConn(_dir.Path, "", "")
            Dim found As DataTable = conn.SearchUser("department='Sales' and title='Sales*'", "Sales", "cn", "title").Tables("Sales")
            Dim paths As DataTable = conn.SearchUser("sn='Lee'", "").Tables("SearchTbl")

            Assert.Equal(2, found.Rows.Count)
            Assert.Equal("Sales Manager", found.Select("cn='David Cohen'")(0)("title"))
            Assert.Equal("Sales Representative", found.Select("cn='Tom Baker'")(0)("title"))
            Assert.Equal("LDAP://127.0.0.1:" & _dir.Port & "/CN=Ann Lee,OU=People,DC=corp,DC=example", paths.Rows(0)("ADsPath"))
        End Using
    End Sub

    <Fact>
    Public Sub GetAllUsersListsUsersAndContacts()
        Using conn As New OLEDBConn(_dir.Path)
            Dim users As DataTable = conn.GetAllUsers()

            Assert.Equal("Supplier Relations", users.Select("cn='Olivia Martin'")(0)("department"))
            Assert.Equal("+1 555 0101", users.Select("cn='Sarah Connor'")(0)("telephoneNumber"))
            Assert.Equal(DBNull.Value, users.Select("cn='Ahmed Hassan'")(0)("mobile"))
        End Using
    End Sub

End Class
