' Manages Active Directory entries through System.DirectoryServices. It creates users, groups and
' organizational units, edits attributes and passwords, deletes and moves entries, and changes
' group membership. It also reads attributes back as a collection or an XML document. Every public
' operation repeats one pattern: check the stored connection settings for the chosen security
' context, bind a root DirectoryEntry to the stored path, find targets with
' DirectorySearcher.FindOne using a filter, act on the found entry and call CommitChanges. The
' only shared state is the path, user and password fields, which a constructor, the config reader
' or the properties fill and every call reads afresh.
Imports System.DirectoryServices
Imports System.Text
Imports System.Xml


Public Class ADNavigator
    Implements ADFinder.Utils.IADNavigator

    ''' <summary>
    ''' Connection settings read by every operation. They start empty, so an instance built with
    ''' New(False) fails each call in CheckLoadLDAPLoginProperties until LdapPath is set, and for
    ''' the config-file context also LdapUser and LdapPassword.
    ''' </summary>
    Private _LDAPPath As String = String.Empty
    Private _LDAPUser As String = String.Empty
    Private _LDAPPassword As String = String.Empty

    ''' <summary>
    ''' With no argument, the settings are read from ConfigReader once, here. Passing False leaves
    ''' them empty for the caller to set through the properties.
    ''' </summary>
    Public Sub New(Optional ByVal LoadLDAPLoginPropertiesFromConfigFile As Boolean = True)
        If LoadLDAPLoginPropertiesFromConfigFile = True Then
            LoadFromConfig()
        End If
    End Sub

    ''' <summary>
    ''' Takes the settings directly. User and password default to empty, which only the current-user
    ''' security contexts accept, because the config-file context requires both.
    ''' </summary>
    Public Sub New(ByVal ADPath As String, Optional ByVal ADUser As String = "", Optional ByVal ADPassword As String = "")
        _LDAPPath = ADPath
        _LDAPUser = ADUser
        _LDAPPassword = ADPassword
    End Sub

    ''' <summary>
    ''' Copies the root path, user name and password from ConfigReader into the fields. Only the
    ''' default constructor calls it.
    ''' </summary>
    Private Sub LoadFromConfig()
        _LDAPPath = ADFinder.Utils.ConfigReader.ADRootPath
        _LDAPUser = ADFinder.Utils.ConfigReader.ADUsername
        _LDAPPassword = ADFinder.Utils.ConfigReader.ADpassword
    End Sub

    ''' <summary>
    ''' Guard run at the start of every operation. The path must never be blank. User and password
    ''' are checked only when blnCheckPathOnly is False, which callers pass for the config-file
    ''' context because only that context binds with explicit credentials. Blank means empty after
    ''' Trim, so "   " fails too, and each failure is an ADException with ERROR_EMPTY_VALUE.
    ''' </summary>
    Private Sub CheckLoadLDAPLoginProperties(ByVal blnCheckPathOnly As Boolean)
        If _LDAPPath.Trim = String.Empty Then
            Throw New ADFinder.Utils.ADException("Initialization LDAP path was not presented.", Constants.ERROR_EMPTY_VALUE, Nothing)
        End If

        If blnCheckPathOnly = False Then

            If _LDAPUser.Trim = String.Empty Then
                Throw New ADFinder.Utils.ADException("Initialization LDAP user was not presented.", Constants.ERROR_EMPTY_VALUE, Nothing)
            End If

            If _LDAPPassword.Trim = String.Empty Then
                Throw New ADFinder.Utils.ADException("Initialization LDAP user password was not presented.", Constants.ERROR_EMPTY_VALUE, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes a value usable inside an LDAP search filter by replacing backslash, '*', '(', ')' and
    ''' NUL with a backslash and two hex digits, as LDAP filter syntax requires; other characters
    ''' pass through. Example: "a*(b)" becomes "a\2a\28b\29", so a name cannot act as a wildcard or
    ''' close the filter early. Each character is visited once, so the backslashes this adds are not
    ''' escaped again. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Dim sb As New StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Shortest overload: it passes an empty password to the next overload, which uses the
    ''' config-file security context by default.
    ''' </summary>
    Public Function AddUser(ByVal cn As String) As Boolean Implements IADNavigator.AddUser
        Return AddUser(cn, String.Empty)
    End Function

    ''' <summary>
    ''' Adds an empty Location and no extra attributes, then defers to the full-argument chain.
    ''' </summary>
    Public Function AddUser(ByVal cn As String, ByVal Password As String, Optional ByVal SecurityContext As Constants.ADSISecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE) As Boolean Implements IADNavigator.AddUser
        Return AddUser(cn, Password, String.Empty, SecurityContext)
    End Function

    ''' <summary>
    ''' Fills in the account flags ACCOUNT_DISABLE and CANT_CHANGE_PASSWORD, so every user made
    ''' through the shorter overloads gets those two flags.
    ''' </summary>
    Public Function AddUser(ByVal cn As String, ByVal Password As String, ByVal Location As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean Implements IADNavigator.AddUser
        Return AddUser(cn, Password, Constants.ADSIAccountStatuses.ACCOUNT_DISABLE, Constants.ADSIAccountPasswordStatuses.CANT_CHANGE_PASSWORD, Location, SecurityContext, Attributes)
    End Function

    ''' <summary>
    ''' Creates a user in several steps. It validates settings, binds the root and refuses if any
    ''' entry below the root already has this cn. It then finds the parent, adds the child and sets
    ''' objectClass, userAccountControl and the attributes. Finally it commits, sets the password
    ''' and commits again. Failures come back as ADException with ERROR_USER_ALREADY_EXISTS or
    ''' ERROR_LOCATION_NOT_FOUND, or as the directory's own exception.
    ''' </summary>
    Public Function AddUser(ByVal cn As String, ByVal Password As String, ByVal AccountStatus As Constants.ADSIAccountStatuses, ByVal AccountPasswordStatus As Constants.ADSIAccountPasswordStatuses, _
                            ByVal Location As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean Implements IADNavigator.AddUser

        ' Starts as the root entry. It is later replaced by the parent and then by the new child,
        ' and the Finally closes whichever entry it holds when the method leaves.
        Dim tmpObject As New DirectoryEntry
        Dim intI As Integer
        Dim strAttribute As String = String.Empty
        Dim strValue As String = String.Empty

        Try
            ' The config-file context needs path, user and password. The other two contexts need
            ' only the path, because they bind as the current Windows identity.
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            ' The config-file context binds with the stored user and password. The other contexts
            ' set no user name, so the bind uses the caller's current credentials; Secure asks for
            ' Windows authentication and Sealing encrypts the traffic.
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                ' The SSL variant also adds Encryption, which makes the bind go over SSL.
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ' Uniqueness check. The searcher starts at the root and by default searches its whole
            ' subtree, so a matching cn anywhere below the root blocks creation, not only one
            ' under Location. The cn is escaped, so a "*" in it cannot match every entry.
            ds.Filter = "cn=" & EscapeLdapFilterValue(cn)
            sr = ds.FindOne

            If Not sr Is Nothing Then
                Throw New ADFinder.Utils.ADException("User " & cn & " already exists.", Constants.ERROR_USER_ALREADY_EXISTS, Nothing)
            End If

            sr = Nothing
            ' Location is used as a search filter, not as a path, so it must be a filter
            ' expression naming the parent container, such as "(ou=Staff)". It is inserted
            ' unescaped, and the first match becomes the parent.
            ds.Filter = Location

            sr = ds.FindOne

            If Not sr Is Nothing Then
                ' From here on the entry found by the Location filter, not the root, is the object
                ' being changed.
                tmpObject = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException(Location & " not found.", Constants.ERROR_LOCATION_NOT_FOUND, Nothing)
            End If

            Dim blnFoundSAMAccountName As Boolean = False

            ' Creates the child in memory under the parent. Nothing reaches the directory until
            ' CommitChanges below.
            tmpObject = tmpObject.Children.Add("CN=" & cn, "user")
            tmpObject.Properties("objectClass").Add("user")
            ' The status and password flags are OR-ed into one bit mask and stored as its decimal
            ' string.
            tmpObject.Properties("userAccountControl").Add(CStr(AccountStatus Or AccountPasswordStatus))

            ' Each entry must be "name=value" and is split at the first '=', so
            ' "description=a=b" sets description to "a=b"; an entry without '=' makes
            ' Substring throw. The name samAccountName, in any case after trimming, suppresses
            ' the default, and values that are blank after trimming are skipped.
            For intI = Attributes.GetLowerBound(0) To Attributes.GetUpperBound(0)

                strAttribute = Attributes(intI).Substring(0, Attributes(intI).IndexOf("="))
                strValue = Attributes(intI).Substring(Attributes(intI).IndexOf("=") + 1)

                'it is obligatory to have samaccountname ..
                If String.Compare(strAttribute.Trim, "samAccountName", True) = 0 Then
                    blnFoundSAMAccountName = True
                End If

                If strValue.Trim <> String.Empty Then
                    tmpObject.Properties(strAttribute).Add(strValue)
                End If

            Next

            ' Written before the first commit, so the new user is created with a logon name; cn is
            ' used as given.
            If blnFoundSAMAccountName = False Then
                tmpObject.Properties("samAccountName").Add(cn)
            End If

            ' This first commit creates the entry. SetPassword works only on an entry that already
            ' exists in the directory, so the password step must come after it.
            tmpObject.CommitChanges()

            ' A blank or whitespace-only password skips SetPassword, so this call sets no
            ' password.
            If Password.Trim <> String.Empty Then
                tmpObject.Invoke("SetPassword", New Object() {Password})
                tmpObject.CommitChanges()
            End If

            Return True

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces attribute values on the first entry matched by filter_expression. Each "name=value"
    ''' string is split at the first '=', so "title=Lead" sets title to "Lead". Assigning Value
    ''' replaces every existing value with that one string, and blank values are not skipped here,
    ''' unlike in AddUser. All changes go out in one CommitChanges, so an entry without '=' makes
    ''' Substring throw before anything is written.
    ''' </summary>
    Public Function ChangeUserProperties(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean Implements IADNavigator.ChangeUserProperties
        Dim tmpObject As New DirectoryEntry
        Dim intI As Integer
        Dim strAttribute As String = String.Empty
        Dim strValue As String = String.Empty

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ' The filter is passed through unescaped, so callers build a complete filter
            ' themselves, such as "(cn=Sales)".
            ds.Filter = filter_expression
            sr = ds.FindOne

            If Not sr Is Nothing Then
                tmpObject = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("Expression " & filter_expression & " return no results.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            ' An empty Attributes array runs no passes, and the entry is committed unchanged.
            For intI = Attributes.GetLowerBound(0) To Attributes.GetUpperBound(0)

                strAttribute = Attributes(intI).Substring(0, Attributes(intI).IndexOf("="))
                strValue = Attributes(intI).Substring(Attributes(intI).IndexOf("=") + 1)

                tmpObject.Properties(strAttribute).Value = strValue

            Next

            tmpObject.CommitChanges()

            Return True

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the first entry matched by filter_expression together with everything beneath it.
    ''' DeleteTree removes the whole subtree, so a matched container loses its children too. No
    ''' match raises ERROR_USER_NOT_FOUND before anything is removed.
    ''' </summary>
    Public Function DeleteUser(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext) As Boolean Implements IADNavigator.DeleteUser
        Dim tmpObject As New DirectoryEntry

        Try

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ds.Filter = filter_expression
            sr = ds.FindOne

            If Not sr Is Nothing Then
                tmpObject = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("Expression " & filter_expression & " return no results.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            tmpObject.DeleteTree()
            tmpObject.CommitChanges()

            Return True

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Resets the password of the first match through the ADSI SetPassword method, which does not
    ''' need the old password. NewPassword is passed as given, with no blank check, unlike in
    ''' AddUser.
    ''' </summary>
    Public Function ChangeUserPassword(ByVal filter_expression As String, ByVal NewPassword As String, ByVal SecurityContext As Constants.ADSISecurityContext) As Boolean Implements IADNavigator.ChangeUserPassword
        Dim tmpObject As New DirectoryEntry

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ds.Filter = filter_expression
            sr = ds.FindOne

            If Not sr Is Nothing Then
                tmpObject = sr.GetDirectoryEntry

                ' Invoke calls the native ADSI method through the entry. The commit follows before
                ' True is returned.
                tmpObject.Invoke("SetPassword", New Object() {NewPassword})
                tmpObject.CommitChanges()

                Return True
            Else
                Throw New ADFinder.Utils.ADException("Expression " & filter_expression & " return no results.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds values to attributes of the first entry matched by the filter held in object_path. Each
    ''' "name=value" string is first appended with Add, which keeps the existing values of a
    ''' multi-valued attribute; if Add throws, the value is assigned instead. Blank values are
    ''' neither trimmed nor skipped, and all changes go out in one CommitChanges.
    ''' </summary>
    Public Function ModifyObject(ByVal object_path As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean Implements IADNavigator.ModifyObject

        Dim tmpObject As New DirectoryEntry
        Dim intI As Integer
        Dim strAttribute As String = String.Empty
        Dim strValue As String = String.Empty

        Try

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ' object_path is a filter expression here, passed unescaped, and only the first match
            ' is changed.
            ds.Filter = object_path
            sr = ds.FindOne

            If Not sr Is Nothing Then
                tmpObject = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("Expression " & object_path & " return no results.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            ' Example: passing "otherTelephone=1" and "otherTelephone=2" appends both values to
            ' the same attribute before the single commit.
            For intI = Attributes.GetLowerBound(0) To Attributes.GetUpperBound(0)

                strAttribute = Attributes(intI).Substring(0, Attributes(intI).IndexOf("="))
                strValue = Attributes(intI).Substring(Attributes(intI).IndexOf("=") + 1)

                Try
                    'should add value to possible collection of values for the property 
                    tmpObject.Properties(strAttribute).Add(strValue)

                Catch ex As Exception
                    'in this case property may be single valued
                    tmpObject.Properties(strAttribute).Value = strValue
                End Try

            Next

            tmpObject.CommitChanges()

            Return True

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Adds a user to a group by appending the user's distinguishedName to the group's member
    ''' attribute. Both are found through the same attribute named by searchBy, CN by default; the
    ''' values are escaped but searchBy itself is inserted as given. The user is looked up first, so
    ''' a missing user is reported even when the group is missing too, and both cases raise
    ''' ERROR_USER_NOT_FOUND. Only the group entry is committed, since membership is stored on the
    ''' group.
    ''' </summary>
    Public Sub AddUserToGroup(ByVal user As String, ByVal group As String, ByVal SecurityContext As Constants.ADSISecurityContext, Optional ByVal searchBy As String = "CN")
        Dim tmpObject As New DirectoryEntry
        Dim usr As DirectoryEntry = New DirectoryEntry
        Dim groupEntry As DirectoryEntry = New DirectoryEntry

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If


            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ' Example: user "Ops (temp)" with the default searchBy gives the filter "CN=Ops
            ' \28temp\29".
            ds.Filter = searchBy & "=" & EscapeLdapFilterValue(user)
            sr = ds.FindOne

            If Not sr Is Nothing Then
                usr = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("User " & user & " not found.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            ' The same searcher is reused with only its filter changed, so the group search starts
            ' from the same root with the same credentials.
            ds.Filter = searchBy & "=" & EscapeLdapFilterValue(group)
            sr = ds.FindOne

            If Not sr Is Nothing Then
                groupEntry = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("Group " & group & " not found.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            Dim groupMembers As PropertyValueCollection

            groupMembers = groupEntry.Properties("member")

            ' distinguishedName is read from the user entry. Add appends it to the group's member
            ' values, which are sent at the CommitChanges that follows.
            groupMembers.Add(usr.Properties("distinguishedName").Value)

            'should look more elagant but for now I see not other way
            groupEntry.CommitChanges()

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reverse of AddUserToGroup. It uses the same lookup by searchBy, removes the user's
    ''' distinguishedName from the group's member values, and commits the group and then the user
    ''' entry. A missing user or group raises ERROR_USER_NOT_FOUND before anything changes.
    ''' </summary>
    Public Sub RemoveUserFromGroup(ByVal user As String, ByVal group As String, ByVal SecurityContext As Constants.ADSISecurityContext, Optional ByVal searchBy As String = "CN")
        Dim tmpObject As New DirectoryEntry
        Dim usr As DirectoryEntry = New DirectoryEntry
        Dim grp As DirectoryEntry = New DirectoryEntry

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If


            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ds.Filter = searchBy & "=" & EscapeLdapFilterValue(user)
            sr = ds.FindOne

            If Not sr Is Nothing Then
                usr = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("User " & user & " not found.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            ds.Filter = searchBy & "=" & EscapeLdapFilterValue(group)
            sr = ds.FindOne

            If Not sr Is Nothing Then
                grp = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException("Group " & group & " not found.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

            ' Remove takes out the member value equal to the user's distinguishedName. The change
            ' is sent by the group's commit.
            grp.Properties("member").Remove(usr.Properties("distinguishedName").Value)

            grp.CommitChanges()
            usr.CommitChanges()

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates a group or organizational unit named object_cn under the first entry matched by the
    ''' object_path filter. The uniqueness check, parent lookup and attribute handling match
    ''' AddUser, but there is no password step, and samAccountName is defaulted only for groups. A
    ''' cn already present raises ERROR_USER_ALREADY_EXISTS, and a parent filter with no match
    ''' raises ERROR_LOCATION_NOT_FOUND.
    ''' </summary>
    Public Function CreateObject(ByVal object_cn As String, ByVal object_path As String, ByVal object_type As Constants.ADSIObjectTypes, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean Implements IADNavigator.CreateObject
        Dim tmpObject As New DirectoryEntry
        Dim intI As Integer
        Dim strAttribute As String = String.Empty
        Dim strValue As String = String.Empty

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ' The check filters on cn for both object types, so an OU name is compared against the
            ' cn values of entries below the root, not against ou values.
            ds.Filter = "cn=" & EscapeLdapFilterValue(object_cn)
            sr = ds.FindOne

            If Not sr Is Nothing Then
                Throw New ADFinder.Utils.ADException("Object " & object_cn & " already exists.", Constants.ERROR_USER_ALREADY_EXISTS, Nothing)
            End If

            sr = Nothing
            ds.Filter = object_path

            sr = ds.FindOne

            If Not sr Is Nothing Then
                tmpObject = sr.GetDirectoryEntry
            Else
                Throw New ADFinder.Utils.ADException(object_path & " not found.", Constants.ERROR_LOCATION_NOT_FOUND, Nothing)
            End If

            Dim blnFoundSAMAccountName As Boolean = False


            ' Groups get the relative name "CN=" plus the name and the class "Group"; OUs get
            ' "OU=" plus the name and the class "organizationalUnit". The child exists only in
            ' memory until CommitChanges.
            Select Case object_type
                Case Constants.ADSIObjectTypes.OBJECT_GROUP
                    tmpObject = tmpObject.Children.Add("CN=" & object_cn, "Group")
                    tmpObject.Properties("objectClass").Add("Group")
                Case Constants.ADSIObjectTypes.OBJECT_OU
                    tmpObject = tmpObject.Children.Add("OU=" & object_cn, "organizationalUnit")
                    tmpObject.Properties("objectClass").Add("organizationalUnit")
            End Select

            For intI = Attributes.GetLowerBound(0) To Attributes.GetUpperBound(0)

                strAttribute = Attributes(intI).Substring(0, Attributes(intI).IndexOf("="))
                strValue = Attributes(intI).Substring(Attributes(intI).IndexOf("=") + 1)

                'it is obligatory to have samaccountname, so just check if attribusr were passed in function, or not 
                If String.Compare(strAttribute.Trim, "samAccountName", True) = 0 Then
                    blnFoundSAMAccountName = True
                End If

                If strValue.Trim <> String.Empty Then
                    tmpObject.Properties(strAttribute).Add(strValue)
                End If
            Next

            ' Only groups get the samAccountName default; OUs receive attributes only from the
            ' Attributes list.
            If object_type = Constants.ADSIObjectTypes.OBJECT_GROUP AndAlso blnFoundSAMAccountName = False Then
                tmpObject.Properties("samAccountName").Add(object_cn)
            End If

            tmpObject.CommitChanges()

            Return True

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Moves the first entry matched by the object_path filter into the container matched by
    ''' destination_path, which is also a filter. The object is searched first, so a missing object
    ''' is reported even when the destination is missing too. Both missing cases raise
    ''' ERROR_USER_NOT_FOUND.
    ''' </summary>
    Public Function MoveObject(ByVal object_path As String, ByVal destination_path As String, ByVal SecurityContext As Constants.ADSISecurityContext) As Boolean Implements IADNavigator.MoveObject
        Dim tmpObject As New DirectoryEntry

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ds.Filter = object_path
            sr = ds.FindOne

            If Not sr Is Nothing Then
                tmpObject = sr.GetDirectoryEntry

                ' The second search reuses the searcher, still rooted at the bound root, so the
                ' destination can be anywhere under it.
                ds.Filter = destination_path
                sr = ds.FindOne

                If Not sr Is Nothing Then
                    Dim newLocationDirectoryEntry As DirectoryEntry

                    newLocationDirectoryEntry = sr.GetDirectoryEntry

                    ' MoveTo keeps the entry's relative name and changes only its parent. The
                    ' commit that follows ends the call.
                    tmpObject.MoveTo(newLocationDirectoryEntry)

                    tmpObject.CommitChanges()

                    Return True
                Else
                    Throw New ADFinder.Utils.ADException("Expression " & destination_path & " return no results.", Constants.ERROR_USER_NOT_FOUND, Nothing)
                End If

            Else
                Throw New ADFinder.Utils.ADException("Expression " & object_path & " return no results.", Constants.ERROR_USER_NOT_FOUND, Nothing)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Path of the directory entry for the first match of object_search_criteria, which
    ''' turns a filter into a path. No match raises ERROR_LOCATION_NOT_FOUND. Nothing is changed or
    ''' committed.
    ''' </summary>
    Public Function GetObjectPath(ByVal object_search_criteria As String, ByVal SecurityContext As Constants.ADSISecurityContext) As String Implements IADNavigator.GetObjectPath
        Dim tmpObject As New DirectoryEntry
        Dim objectPath As String = String.Empty
        Dim strValue As String = String.Empty

        Try
            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            ' searching active directory 
            Dim ds As New DirectorySearcher(tmpObject)
            Dim sr As SearchResult

            ds.Filter = object_search_criteria
            sr = ds.FindOne

            ' Throws instead of returning an empty string, so every returned value is a path of an
            ' entry that was found.
            If sr Is Nothing Then
                Throw New ADFinder.Utils.ADException("Object " & object_search_criteria & " not found.", Constants.ERROR_LOCATION_NOT_FOUND, Nothing)
            End If

            'This is logical for now. If some types will out of standard it will be needed to update the code
            Return sr.GetDirectoryEntry.Path

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Each property reads or replaces one connection setting. Because every operation checks and
    ''' reads the fields when it starts, a change takes effect at the next call.
    ''' </summary>
    Public Property LdapPassword() As String Implements IADNavigator.LdapPassword
        Get
            Return _LDAPPassword
        End Get
        Set(ByVal Value As String)
            _LDAPPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' The root every search starts from; all filters are evaluated in the subtree below it.
    ''' </summary>
    Public Property LdapPath() As String Implements IADNavigator.LdapPath
        Get
            Return _LDAPPath
        End Get
        Set(ByVal Value As String)
            _LDAPPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Used together with LdapPassword only by the config-file security context.
    ''' </summary>
    Public Property LdapUser() As String Implements IADNavigator.LdapUser
        Get
            Return _LDAPUser
        End Get
        Set(ByVal Value As String)
            _LDAPUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads attributes of the first entry matched by filter_expression into a CustCollection keyed
    ''' by each name in PropertiesToLoad, in the order given. The names are also added to the
    ''' search's PropertiesToLoad. The stored values come from the entry fetched with
    ''' GetDirectoryEntry, not from the search result. No match raises ERROR_USER_NOT_FOUND rather
    ''' than returning Nothing, unlike GetUserXML.
    ''' </summary>
    Public Function GetUserCollection(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray PropertiesToLoad() As String) As CustCollection Implements IADNavigator.GetUserCollection
        Dim tmpObject As New DirectoryEntry
        Dim sresult As SearchResult
        ' The searcher is built before Path and credentials are set. It holds a reference to
        ' tmpObject itself, so the settings made below still apply to its search.
        Dim dsearcher As New DirectorySearcher(tmpObject)
        Dim objcollection As CustCollection
        Dim i As Int32
        objcollection = New CustCollection


        Try

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            dsearcher.Filter = filter_expression

            ' With no names passed, ParamArray gives an empty array whose upper bound is -1. Both
            ' loops then run zero times, and a match returns an empty collection.
            For i = 0 To PropertiesToLoad.GetUpperBound(0)
                dsearcher.PropertiesToLoad.Add(PropertiesToLoad(i))
            Next
            sresult = dsearcher.FindOne


            If sresult Is Nothing Then
                Throw New ADFinder.Utils.ADException("User not found.", Constants.ERROR_USER_NOT_FOUND)
            End If

            Dim dentry As DirectoryEntry
            dentry = sresult.GetDirectoryEntry

            For i = 0 To PropertiesToLoad.GetUpperBound(0)
                ' Value is Nothing for an attribute with no values, the value itself for one, and
                ' an object array for several, so callers must handle all three shapes.
                objcollection.Add(PropertiesToLoad(i), dentry.Properties(PropertiesToLoad(i)).Value)
            Next

            Return objcollection

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds an XML document for the first entry matched by filter_expression: a ROOT element
    ''' holding one element per requested attribute name. Inside each is one NODE_VAL per value,
    ''' holding only the text between the value's first '=' and its next unescaped comma. For
    ''' distinguished-name values such as member this is the name in the first component. Values
    ''' come from the search result, not from the entry, and no match returns Nothing.
    ''' </summary>
    Public Function GetUserXML(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray PropertiesToLoad() As String) As XmlDocument Implements IADNavigator.GetUserXML
        Dim tmpObject As New DirectoryEntry
        Dim sresult As SearchResult
        ' As in GetUserCollection, the searcher holds tmpObject itself, so the Path and
        ' credentials set below reach it.
        Dim dsearcher As New DirectorySearcher(tmpObject)
        Dim docToReturn As XmlDocument
        Dim aux As String = String.Empty
        Dim intI As Integer
        docToReturn = New XmlDocument
        ' Collects the NODE_VAL elements for one attribute. It is emptied after each attribute so
        ' values do not carry into the next element.
        Dim auxstringbuffer As New StringBuilder(String.Empty)

        Try

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                CheckLoadLDAPLoginProperties(False)
            Else
                CheckLoadLDAPLoginProperties(True)
            End If

            tmpObject.Path = _LDAPPath

            If SecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE Then
                tmpObject.Password = _LDAPPassword
                tmpObject.Username = _LDAPUser
            ElseIf SecurityContext = Constants.ADSISecurityContext.IMPERSONATE_CURRENT_USER_USING_SSL Then
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Encryption Or AuthenticationTypes.Sealing
            Else
                tmpObject.AuthenticationType = AuthenticationTypes.Secure Or AuthenticationTypes.Sealing
            End If

            dsearcher.Filter = filter_expression

            For intI = 0 To PropertiesToLoad.GetUpperBound(0)
                dsearcher.PropertiesToLoad.Add(PropertiesToLoad(intI))
            Next
            sresult = dsearcher.FindOne

            If Not sresult Is Nothing Then

                tmpObject = sresult.GetDirectoryEntry

                For intI = 0 To PropertiesToLoad.GetUpperBound(0)

                    Dim item As Object
                    Dim Offset1 As Integer
                    Dim Offset2 As Integer

                    ' Worked example for "CN=Sales\, East,OU=Groups,DC=corp". Offset1 is 2. The
                    ' first comma, at 9, follows a backslash, so the scan moves on to 15.
                    ' Substring(3, 12) then yields "Sales\, East", which becomes "Sales, East".
                    For Each item In sresult.Properties(PropertiesToLoad(intI))
                        ' Both searches start at index 1, so a character at position 0 is never
                        ' taken as the '=' or the comma.
                        Offset1 = CStr(item).IndexOf("=", 1)
                        Offset2 = CStr(item).IndexOf(",", 1)
                        ' A comma escaped as "\," belongs to the name, as in "CN=Lee\, Ann".
                        Do While Offset2 > 0 AndAlso CStr(item).Chars(Offset2 - 1) = "\"c
                            Offset2 = CStr(item).IndexOf(",", Offset2 + 1)
                        Loop
                        ' A value with no '=' after its first character ends the loop over this
                        ' attribute's values. Values already appended stay, and the attribute's
                        ' element is still written. Requesting "cn", whose value "Sales" has no
                        ' '=', therefore gives an empty cn element.
                        If Offset1 = -1 Then Exit For
                        ' A value with '=' and no comma after it is kept to its end.
                        If Offset2 = -1 Then Offset2 = CStr(item).Length
                        ' The name is escaped as XML text, so "&" or "<" in it still loads.
                        auxstringbuffer.Append("<NODE_VAL>" & System.Security.SecurityElement.Escape(CStr(item).Substring(Offset1 + 1, Offset2 - Offset1 - 1).Replace("\,", ",")) & "</NODE_VAL>")
                    Next

                    ' Attribute names become element names as given, so the document loads only
                    ' when each requested name is a valid XML name.
                    aux = aux & "<" & PropertiesToLoad(intI) & ">" & auxstringbuffer.ToString & "</" & PropertiesToLoad(intI) & ">"
                    auxstringbuffer.Remove(0, auxstringbuffer.Length)

                Next

                ' Example: names "cn" and "memberOf" give
                ' "<ROOT><cn></cn><memberOf><NODE_VAL>Sales, East</NODE_VAL></memberOf></ROOT>"
                ' for the values traced above.
                aux = "<ROOT>" & aux & "</ROOT>"

                docToReturn.LoadXml(aux)

                Return docToReturn
            Else
                ' Returns Nothing instead of throwing when nothing matches, so callers must test
                ' the result.
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        Finally
            tmpObject.Close()
            tmpObject.Dispose()
        End Try

    End Function

End Class
