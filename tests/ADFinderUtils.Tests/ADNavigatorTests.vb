Imports ADFinder.Utils

<Collection("Directory")>
Public Class ADNavigatorTests

    ''' <summary>
    ''' Every call in this class passes this same security context.
    ''' </summary>
    Private Const Context As Constants.ADSISecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER
    Private ReadOnly _nav As ADNavigator

    Public Sub New(dir As DirectoryStandIn)
        _nav = New ADNavigator(dir.Path)
    End Sub

    <Fact>
    Public Sub AddUserChangeItsPropertiesAndDeleteIt()
        ' No container and no extra properties are given. The check below expects sAMAccountName
        ' to be filled from the common name and userAccountControl to read "66".
        Assert.True(_nav.AddUser("Test Added", "", Context))
        ' Entries are found by a parenthesised filter, and properties are given as "name=value"
        ' strings.
        Assert.True(_nav.ChangeUserProperties("(cn=Test Added)", Context, "title=Tester", "mail=test.added@corp.example"))

        Dim user As CustCollection = _nav.GetUserCollection("(cn=Test Added)", Context, "title", "mail", "sAMAccountName", "userAccountControl")
        Assert.Equal("Tester", user("title").Value)
        Assert.Equal("test.added@corp.example", user("mail").Value)
        Assert.Equal("Test Added", user("sAMAccountName").Value)
        Assert.Equal("66", CStr(user("userAccountControl").Value))

        Assert.True(_nav.DeleteUser("(cn=Test Added)", Context))
        ' Once the entry is deleted, a filter that matches nothing makes GetUserXML return
        ' Nothing.
        Assert.Null(_nav.GetUserXML("(cn=Test Added)", Context, "cn"))
    End Sub

    <Fact>
    Public Sub AGivenLogonNameIsKeptAndGetUserXMLGivesWholeNames()
        ' The memberOf value holds an escaped comma "\,". The XML must give the whole common name
        ' with a plain comma, not cut it there.
        Assert.True(_nav.AddUser("Test Xml", "", "(ou=People)", Context, "sAMAccountName=txml", "memberOf=CN=Lee\, Ann & Co,OU=People,DC=corp,DC=example"))
        Try
            Assert.Equal("txml", _nav.GetUserCollection("(cn=Test Xml)", Context, "sAMAccountName")("sAMAccountName").Value)
            Assert.Equal("Lee, Ann & Co", _nav.GetUserXML("(cn=Test Xml)", Context, "memberOf").SelectSingleNode("/ROOT/memberOf/NODE_VAL").InnerText)
        Finally
            _nav.DeleteUser("(cn=Test Xml)", Context)
        End Try
    End Sub

    <Fact>
    Public Sub MoveObjectPutsTheEntryUnderTheDestination()
        Assert.True(_nav.AddUser("Test Moved", "", "(ou=People)", Context, "sn=Moved"))

        Assert.True(_nav.MoveObject("(cn=Test Moved)", "(ou=Contacts)", Context))

        ' The path is compared case-insensitively, since the attribute names in it may come back
        ' in other case.
        Assert.EndsWith("/cn=Test Moved,ou=Contacts,dc=corp,dc=example", _nav.GetObjectPath("(cn=Test Moved)", Context), StringComparison.OrdinalIgnoreCase)
        _nav.DeleteUser("(cn=Test Moved)", Context)
    End Sub

End Class
