Imports ADFinder.Utils

<Collection("Directory")>
Public Class MenuBuilderTests

    Private ReadOnly _dir As DirectoryStandIn

    Public Sub New(dir As DirectoryStandIn)
        _dir = dir
    End Sub

    <Fact>
    Public Sub CheckUserRoleGrantsThePagesOfTheUsersRoles()
        Dim check As New ADCheck(_dir.Path)
        Assert.True(check.IsAuthenticated("jsmith@corp.example"))
        Dim groups As DataSet = check.UserGroups

        ' "ADFinderApp" names the application whose pages are checked.
        Dim menu As New MenuBuilder("ADFinderApp")

        ' The sample user's groups are expected to grant Sync.aspx and Edit.aspx but not
        ' Reports.aspx.
        Assert.True(menu.CheckUserRole("Sync.aspx", groups))
        Assert.True(menu.CheckUserRole("Edit.aspx", groups))
        Assert.False(menu.CheckUserRole("Reports.aspx", groups))
    End Sub

End Class
