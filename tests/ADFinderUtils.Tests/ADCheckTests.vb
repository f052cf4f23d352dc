Imports ADFinder.Utils

''' <summary>
''' The "Directory" collection gives every test class in it the same DirectoryStandIn, passed in by
''' the constructor. The sample directory and its ADConfig.xml are therefore set up once and shared,
''' so entries one test adds are visible to the others.
''' </summary>
<Collection("Directory")>
Public Class ADCheckTests

    Private ReadOnly _dir As DirectoryStandIn

    Public Sub New(dir As DirectoryStandIn)
        _dir = dir
    End Sub

    <Fact>
    Public Sub IsAuthenticatedTakesTheRightPasswordOnly()
        Assert.True(New ADCheck(_dir.Path).IsAuthenticated("jsmith@corp.example", "Secret123", "CORP"))
        Assert.False(New ADCheck(_dir.Path).IsAuthenticated("jsmith@corp.example", "Secret124", "CORP"))
        ' The exact password is accepted, but a password one character off and an empty password
        ' are both refused. An empty password therefore must not pass as an anonymous bind.
        Assert.False(New ADCheck(_dir.Path).IsAuthenticated("jsmith@corp.example", "", "CORP"))
    End Sub

    <Fact>
    Public Sub GetUserPropertiesReadsTheAuthenticatedUser()
        Dim check As New ADCheck(_dir.Path)
        ' AuthenticateUser settles which user UserCN and GetUserProperties describe.
        Assert.True(check.AuthenticateUser("alee@corp.example", "Secret123", "CORP"))

        Dim props As CustCollection = check.GetUserProperties("mail", "title", "memberOf")

        Assert.Equal("Ann Lee", check.UserCN)
        Assert.Equal("ann.lee@corp.example", props("mail").Value)
        Assert.Equal("Help Desk Analyst", props("title").Value)
        ' A multi-valued attribute comes back as one string: each group's common name in turn,
        ' each followed by "|", including the last.
        Assert.Equal("All Staff|IT Department|", props("memberOf").Value)
    End Sub

    <Fact>
    Public Sub UserGroupsHoldsTheUserAndItsGroupsAtEveryDepth()
        Dim check As New ADCheck(_dir.Path)
        ' This overload takes no password, so this test makes no password bind.
        Assert.True(check.IsAuthenticated("jsmith@corp.example"))

        Dim names As New List(Of String)
        For Each row As DataRow In check.UserGroups.Tables("UsersTbl").Rows
            names.Add(CStr(row("cn")))
        Next
        names.Sort()

        ' The names are sorted first, so row order doesn't matter. The list holds the user's own
        ' row plus every group reached directly or through nesting.
        Assert.Equal({"ADFinder-Admins", "ADFinder-Editors", "ADFinder-Viewers", "All Staff", "IT Department", "John Smith"}, names)
    End Sub

End Class
