Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports ADODB
''' <summary>
''' Holds one OleDb connection through the ADSDSOObject provider and one LDAP search base,
''' _LDAPConnString, which every query method quotes into the FROM clause of an SQL-style directory
''' query. Each constructor opens the connection and sets the base, the query methods build commands
''' on that shared connection, and Dispose closes it. GetAllUsers opens its own ADODB connection and
''' shares only the search base.
''' </summary>
Public NotInheritable Class OLEDBConn
    Implements IDisposable

#Region "variable declaration"

    ''' <summary>
    ''' Opened by every constructor and shared by all OleDb query methods through CreateCommand, so
    ''' those methods expect it to be open; Dispose is the only place it is closed.
    ''' </summary>
    Private oConn As OleDbConnection
    Private _LDAPConnString As String = String.Empty
    Private _User As String = String.Empty
    Private _Password As String = String.Empty
    Private _MenuRootPath As String = String.Empty
    ''' <summary>
    ''' These three are filled only by LoadFromConfig and validated by CheckLoadLDAPLoginProperties
    ''' before the config-based constructor builds its connection string.
    ''' </summary>
    Private _LDAPPath As String = String.Empty
    Private _LDAPUser As String = String.Empty
    Private _LDAPPassword As String = String.Empty


#End Region

#Region " Constructors "

    ''' <summary>
    ''' DirectoryOLEDBConn constructor
    ''' </summary>
    ''' <param name="LoadLDAPLoginPropertiesFromConfigFile">Load LDAP login properties from .config file</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LoadLDAPLoginPropertiesFromConfigFile As Boolean)
        ' Only the True path builds a connection; False falls through to the NotSupported
        ' exception below, and no connection is created.
        If LoadLDAPLoginPropertiesFromConfigFile Then

            ' Must run before the check, because the check reads the fields this call fills from
            ' the configuration.
            Me.LoadFromConfig()

            ' Passing False requires a user and a password as well as the path. This call sits
            ' outside the Try, so a configuration error reaches the caller as
            ' ADFinderConfigurationError rather than being wrapped as ErrorOpeningConnection.
            Me.CheckLoadLDAPLoginProperties(False)
            Try
                ' The configured root path becomes the search base for all later queries on this
                ' instance.
                _LDAPConnString = _LDAPPath
                ' The configured credentials go straight into the provider string, together with a
                ' subtree scope and result caching turned off.
                oConn = New OleDbConnection("Provider=ADSDSOObject;  User ID=" & _LDAPUser & "; Password=" & _LDAPPassword & ";Scope=Subtree;Cache results=false")
                If oConn.State <> ConnectionState.Open Then
                    oConn.Open()
                End If
            Catch ex As Exception
                ' Any failure while building or opening is rethrown as ErrorOpeningConnection,
                ' with the original exception kept as the inner exception.
                Throw New ADException("Can't open connection to directory.", ADException.ADErrorCode.ErrorOpeningConnection, ex)
            End Try
        Else
            Throw New ADException("LoadLDAPLoginPropertiesFromConfigFile must be set to True. False currently not supported.", ADException.ADErrorCode.NotSupported)
        End If
    End Sub


    ''' <summary>
    ''' DirectoryOLEDBConn constructor
    ''' </summary>
    ''' <param name="LDAPConnString">LDAP connection string</param>
    ''' <param name="User">Username</param>
    ''' <param name="Password">Password</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LDAPConnString As String, _
                    ByVal User As String, _
                    ByVal Password As String)
        Try
            _LDAPConnString = LDAPConnString
            ' Unlike the config-based constructor, this one adds no scope or cache settings and
            ' does not check the user or password for blanks.
            oConn = New OleDbConnection("Provider=ADSDSOObject;  User ID=" + User + "; Password=" + Password)
            If oConn.State <> ConnectionState.Open Then
                oConn.Open()
            End If
        Catch ex As Exception
            Throw New ADException("Can't open connection to directory.", ADException.ADErrorCode.ErrorOpeningConnection, ex)
        End Try
    End Sub

    ''' <summary>
    ''' DirectoryOLEDBConn constructor
    ''' </summary>
    ''' <param name="LDAPConnString">LDAP connection string</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LDAPConnString As String, Optional ByVal AuthType As Constants.ADS_AUTHENTICATION_ENUM = Constants.ADS_AUTHENTICATION_ENUM.ADS_SECURE_AUTHENTICATION)
        Try
            _LDAPConnString = LDAPConnString

            ' The authentication enum is passed to the provider as its integer value in the ADSI
            ' Flag setting; it defaults to ADS_SECURE_AUTHENTICATION.
            oConn = New OleDbConnection("Provider=ADSDSOObject; ADSI Flag=" + CType(AuthType, Integer).ToString)
            If oConn.State <> ConnectionState.Open Then
                oConn.Open()
            End If
        Catch ex As Exception
            Throw New ADException("Can't open connection to directory.", ADException.ADErrorCode.ErrorOpeningConnection, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes its search base from the rootDSE of the domain instead of a caller-supplied path.
    ''' </summary>
    Public Sub New()
        'This function will attempt to fetch default domain name for current user
        'using Active Directory's rootDSE object
        Dim RootDSE As Object
        Dim DefaultDomainName As Object
        Try
            ' GetObject binds the rootDSE through COM; because RootDSE is declared As Object, the
            ' Get call below is late-bound.
            RootDSE = GetObject("LDAP://rootDSE")
            DefaultDomainName = RootDSE.Get("defaultNamingContext")
            ' A blank naming context raises an error inside the Try, so the caller receives it as
            ' an ADException whose message has this text appended.
            If CStr(DefaultDomainName).Trim = String.Empty Then
                Throw New ApplicationException("Unable to obtain default domain name. Check if this mashine is member of domain.")
            End If
            'Populate LDAP connection string
            _LDAPConnString = "LDAP://" & CStr(DefaultDomainName)
            oConn = New OleDbConnection("Provider=ADSDSOObject; ADSI Flag=" + CType(Constants.ADS_AUTHENTICATION_ENUM.ADS_SECURE_AUTHENTICATION, Integer).ToString)
            oConn.Open()
        Catch ex As Exception
            Throw New ADException("Can't open connection to directory. " & ex.Message, ADException.ADErrorCode.ErrorOpeningConnection, ex)
        End Try
    End Sub


#End Region

#Region " Methods, Properties and Events "

    ''' <summary>
    ''' Copies four values from ConfigReader; only the path, user and password take part in opening
    ''' the connection.
    ''' </summary>
    Private Sub LoadFromConfig()

        _LDAPPath = ConfigReader.ADRootPath
        _LDAPUser = ConfigReader.ADUsername
        _LDAPPassword = ConfigReader.ADpassword

        _MenuRootPath = ConfigReader.MenuRootPath
    End Sub

    ''' <summary>
    ''' Checks LDAP login properties
    ''' </summary>
    ''' <param name="blnCheckPathOnly"></param>
    ''' <remarks></remarks>
    Private Sub CheckLoadLDAPLoginProperties(ByVal blnCheckPathOnly As Boolean)
        ' All three fields are replaced by LoadFromConfig before this runs, so their String.Empty
        ' initial values do not reach here. If blnCheckPathOnly is True, only the path is
        ' required.
        If _LDAPPath.Trim = String.Empty Then
            Throw New ADException("Initialization LDAP path was not presented.", ADException.ADErrorCode.ADFinderConfigurationError, Nothing)
        End If
        If Not blnCheckPathOnly Then
            If _LDAPUser.Trim = String.Empty Then
                Throw New ADException("Initialization LDAP user was not presented.", ADException.ADErrorCode.ADFinderConfigurationError, Nothing)
            End If
            If _LDAPPassword.Trim = String.Empty Then
                Throw New ADException("Initialization LDAP user password was not presented.", ADException.ADErrorCode.ADFinderConfigurationError, Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills dataset with results of AD search
    ''' </summary>
    ''' <param name="username">Username</param>
    ''' <returns>Filled dataset</returns>
    ''' <remarks></remarks>
    Private Function FillDS(ByVal username As String) As DataSet
        ' Builds UsersTbl holding the user's row and then every group reached through memberOf,
        ' each row pointing to the row that listed it through parent_id. A nested relation on
        ' those columns turns the flat table into a tree.
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("AdDs")
        Dim i As Integer, j As Integer, res_dr As DataRow, col As DataColumn
        Dim data_tab As DataTable
        Dim ArValue As Array
        Dim oTbl As DataTable = New DataTable("UsersTbl")
        oDs.Tables.Add(oTbl)
        ' Neither query returns id, so the auto-increment numbers the rows: the user row gets 0
        ' and each group appended by GetMemberOf gets the next number. parent_id refers to these
        ' numbers.
        col = oTbl.Columns.Add("id", GetType(Int64))
        col.AutoIncrement = True
        col.AutoIncrementSeed = 0
        col.AutoIncrementStep = 1
        oTbl.Columns.Add("parent_id", GetType(Int64))
        oTbl.Columns.Add("cn", GetType(String))
        ' memberOf and member are typed Object because multi-valued attributes come back as
        ' arrays.
        oTbl.Columns.Add("memberOf", GetType(Object))
        oTbl.Columns.Add("ADsPath", GetType(String))
        oTbl.Columns.Add("member", GetType(Object))
        oTbl.Columns.Add("info", GetType(String))
        oTbl.Columns.Add("url", GetType(Object))


        ' The cn must match exactly, and single quotes are doubled to keep the name inside the
        ' literal; for example, O'Brien becomes O''Brien.
        Comm_DirectoryOleDb.CommandText = "SELECT cn,memberOf,ADsPath,member,info,url FROM '" & _LDAPConnString & "' WHERE objectClass='user'  and cn='" & Replace(username, "'", "''") & "'"
        Comm_DirectoryOleDb.CommandType = CommandType.Text
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)
        oDs.AcceptChanges()
        ' The upper bound of the inner For is evaluated once. As a result, only rows present after
        ' the user query are visited here, and group rows that GetMemberOf appends during the loop
        ' are handled by its own recursion.
        For Each data_tab In oDs.Tables
            For j = 0 To data_tab.Rows.Count - 1
                res_dr = data_tab.Rows(j)
                ' User rows get a null parent, which makes them the roots of the nested relation.
                res_dr.Item("parent_id") = DBNull.Value

                If (Not res_dr("memberOf") Is DBNull.Value) Then
                    ArValue = res_dr("memberOf")
                    For i = ArValue.GetLowerBound(0) To ArValue.GetUpperBound(0)
                        ' Each memberOf entry is a group DN. For example, with user id 0 and the
                        ' entry CN=Sales,OU=Groups,DC=x, GetMemberOf appends a Sales row with
                        ' parent_id 0 and then follows Sales's own memberOf.
                        GetMemberOf(ArValue.GetValue(i).ToString, oDs, res_dr("id"))
                    Next
                End If
            Next
        Next
        ' The relation is added only after every row exists. Its constraint requires each non-null
        ' parent_id to match an existing id, which holds because GetMemberOf copies parent ids
        ' from rows already in the table. Nested makes XML output place groups inside their
        ' member.
        oDs.Relations.Add("rel", oTbl.Columns("id"), oTbl.Columns("parent_id"))
        oDs.Relations("rel").Nested = True
        Return oDs
    End Function

    ''' <summary>
    ''' Lists every user and contact under the search base through a separate ADODB connection
    ''' opened with an empty user and password. The OleDb connection and its credentials are not
    ''' involved.
    ''' </summary>
    Public Function GetAllUsers() As DataTable
        Dim oCon As ConnectionClass
        Dim oCmd As CommandClass
        Dim oRs As Recordset
        Dim adapt_DirectoryOleDb As New OleDbDataAdapter
        Dim Users As New DataTable("TBL_Users")
        Dim col As DataColumn
        oCon = New ConnectionClass
        oCon.Provider = "ADsDSOObject"
        oCon.Open("Active Directory Provider", "", "", 0)
        oCmd = New CommandClass
        oCmd.ActiveConnection = oCon
        ' There is no cn filter here, so the result covers every object of class user or contact
        ' under the base.
        oCmd.CommandText = "SELECT cn,sn,givenName,mobile,telephoneNumber,facsimileTelephoneNumber,mail,physicalDeliveryOfficeName,department,title,info FROM '" & _LDAPConnString & "' WHERE  objectClass='user' or objectClass='contact' "
        ' A large page size lets big directories return in pages. Searchscope 2 searches the whole
        ' subtree, and caching is turned off.
        oCmd.Properties.Item("Page Size").Value = 50000
        oCmd.Properties.Item("Timeout").Value = 12000
        oCmd.Properties.Item("Searchscope").Value = 2
        oCmd.Properties.Item("Cache Results").Value = False
        'Execute command in ADO style. And fill Recordset
        oRs = oCmd.Execute(New Object, , 1)
        oRs.MoveFirst()
        'Prepare table
        col = Users.Columns.Add("id", GetType(Int64))
        col.AutoIncrement = True
        col.AutoIncrementSeed = 0
        col.AutoIncrementStep = 1
        Users.Columns.Add("cn", GetType(String))
        Users.Columns.Add("mail", GetType(String))
        Users.Columns.Add("sn", GetType(String))
        Users.Columns.Add("givenName", GetType(String))
        Users.Columns.Add("mobile", GetType(String))
        Users.Columns.Add("physicalDeliveryOfficeName", GetType(String))
        Users.Columns.Add("department", GetType(String))
        Users.Columns.Add("title", GetType(String))
        Users.Columns.Add("info", GetType(String))
        Users.Columns.Add("telephoneNumber", GetType(String))
        Users.Columns.Add("facsimileTelephoneNumber", GetType(String))
        Users.Columns.Add("userAccountControl", GetType(String))
        'Fill table with data
        Users.AcceptChanges()
        Try
            ' This overload of Fill reads an ADO Recordset. Any failure is rethrown as
            ' ApplicationException with the provider's message appended.
            adapt_DirectoryOleDb.Fill(Users, oRs)
        Catch ex As Exception
            Throw New ApplicationException("Unable to retreive users list from Active Directory. Failed with error " & ex.Message, ex)
        End Try
        Users.AcceptChanges()
        adapt_DirectoryOleDb.Dispose()

        Return Users
    End Function

    ''' <summary>
    ''' Appends data to DataSet
    ''' </summary>
    ''' <param name="memberName">MemberOf name</param>
    ''' <param name="parent_id">Parent ID</param>
    ''' <param name="oDs">Dataset to append</param>
    ''' <remarks></remarks>
    Private Sub GetMemberOf(ByVal memberName As String, _
                            ByRef oDs As DataSet, _
                            Optional ByVal parent_id As Int32 = -1)

        ' Appends the group named in memberName to UsersTbl under parent_id and then recurses into
        ' that group's own memberOf, so the recursion depth follows the nesting of groups.
        Dim i As Integer, ArValue As Array
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim j As Integer
        Dim oTbl As DataTable = oDs.Tables("UsersTbl")
        oTbl.AcceptChanges()
        ' The view has no sort, so rows added by the Fill below appear after the existing ones,
        ' starting at index j.
        Dim dataview As System.Data.DataView = New System.Data.DataView(oTbl)
        ' Splitting on both separators places each name after its key. For example,
        ' CN=Sales,OU=Groups,DC=x gives CN, Sales, OU, Groups, DC, x, and the element after the
        ' first CN is Sales. IndexOf is case-sensitive, and a DN with no CN part yields index 0.
        Dim dnParts() As String = memberName.Split(New [Char]() {","c, "="c})

        ' A group already on the way up from the user closes a membership cycle: it is not read again.
        Dim ancestors() As DataRow = oTbl.Select("id=" & parent_id)
        ' Walks from the listing row up through parent_id to a root, comparing cn without regard
        ' to case. For example, with user 0, A 1 and B 2, where B lists A, the walk checks B and
        ' then matches A, so the method stops. With the default of -1, no row matches and the walk
        ' is skipped.
        Do While ancestors.Length > 0
            If String.Compare(CStr(ancestors(0)("cn")), dnParts(Array.IndexOf(dnParts, "CN") + 1), True) = 0 Then Exit Sub
            If IsDBNull(ancestors(0)("parent_id")) Then Exit Do
            ancestors = oTbl.Select("id=" & CStr(ancestors(0)("parent_id")))
        Loop

        ' The row count before the Fill shows whether the group query added anything.
        j = dataview.Count()
        Comm_DirectoryOleDb.CommandText = "SELECT memberOf,cn,ADsPath,info,url FROM '" & _LDAPConnString & "'  WHERE objectClass='group' and (cn='" & Replace(dnParts(Array.IndexOf(dnParts, "CN") + 1), "'", "''") & "')"
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)
        ' Only the first new row, at index j, is linked and followed. If more than one group
        ' shares the cn, the extra rows keep a null parent_id.
        If Not dataview.Count() = j Then
            dataview.Item(j).Item("parent_id") = parent_id
            If (Not dataview.Item(j)("memberOf") Is DBNull.Value) Then
                ArValue = dataview.Item(j)("memberOf")
                For i = ArValue.GetLowerBound(0) To ArValue.GetUpperBound(0)
                    GetMemberOf(ArValue.GetValue(i).ToString, oDs, dataview.Item(j)("id"))
                Next
            End If
        End If
        ' Commits the parent_id edit, so the next call's AcceptChanges and count start from a
        ' settled table.
        oTbl.AcceptChanges()
    End Sub

    Public Function SecCheck(ByVal memberName As String, ByVal pageName As String) As Boolean

        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("AdDs")
        Dim oTbl As DataTable = New DataTable("UsersTbl")
        oDs.Tables.Add(oTbl)
        Dim col As DataColumn
        col = oTbl.Columns.Add("id", GetType(Int64))
        col.AutoIncrement = True
        col.AutoIncrementSeed = 0
        col.AutoIncrementStep = 1
        oTbl.Columns.Add("parent_id", GetType(Int64))
        oTbl.Columns.Add("cn", GetType(String))
        oTbl.Columns.Add("memberOf", GetType(Object))
        oTbl.Columns.Add("ADsPath", GetType(String))
        oTbl.Columns.Add("member", GetType(Object))
        oTbl.Columns.Add("info", GetType(String))

        ' Selects only groups with exactly this cn whose info attribute contains the given text,
        ' with quotes in the name doubled.
        Comm_DirectoryOleDb.CommandText = "SELECT cn,ADsPath,info FROM '" & _LDAPConnString & "' WHERE objectClass='group'  and cn='" & Replace(memberName, "'", "''") & "' and info like '%bublik%'"

        Comm_DirectoryOleDb.CommandType = CommandType.Text
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)

    End Function

    ''' <summary>
    ''' Each requested property becomes an Object column and an entry in the SELECT list. For
    ''' example, mail and title give mail,title. An empty list leaves props as Nothing, so only
    ''' ADsPath is selected, and Fill adds that column.
    ''' </summary>
    Private Function FillPropertiesDS(ByVal cn As String, ByVal ParamArray prop_list() As String) As DataSet
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("PropertiesDS")
        Dim i As Integer
        Dim oTbl As DataTable = New DataTable("PropertiesTbl")
        Dim props As String

        oDs.Tables.Add(oTbl)
        For i = prop_list.GetLowerBound(0) To prop_list.GetUpperBound(0)
            props = props & prop_list(i) & ","
            oTbl.Columns.Add(prop_list(i), GetType(Object))
        Next

        ' Strips the trailing comma that the loop leaves after the last property.
        props = If(props Is Nothing, "ADsPath", props.Remove(props.Length - 1, 1))
        Comm_DirectoryOleDb.CommandText = "SELECT " & props & " FROM '" & _LDAPConnString & "' WHERE objectClass='user' and cn='" & Replace(cn, "'", "''") & "'"
        Comm_DirectoryOleDb.CommandType = CommandType.Text
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)

        Return oDs

    End Function

    ''' <summary>
    ''' Function that builds dataset on User's object
    ''' </summary>
    ''' <param name="username">Target user's cn</param>
    ''' <returns>DataSet with user's properties and recurrently defined groups object user is member of</returns>
    ''' <remarks></remarks>
    Public Function GetMemberOfDS(ByVal username As String) As DataSet
        ' Thin public entry to FillDS; the result is the user row plus the group tree described
        ' there.
        Return FillDS(username)

    End Function

    ''' <summary>
    ''' Special version of User properties load
    ''' </summary>
    ''' <param name="cn">user's cn</param>
    ''' <param name="prop_list">List of properties to load</param>
    ''' <returns>DataSet by user's object</returns>
    ''' <remarks></remarks>
    Public Function GetProperties(ByVal cn As String, ByVal ParamArray prop_list() As String) As DataSet
        Return FillPropertiesDS(cn, prop_list)
    End Function

    ''' <summary>
    ''' Sends custom query to current LDAP path. The only limitation is that query only tries to save data from convenience.
    ''' Client has to take care about data source
    ''' </summary>
    ''' <param name="search_criteria">Here client should place only !!part of ldap query which determines the data to return!!</param>
    ''' <param name="PropertiesToLoad">List of OA properties to load</param>
    ''' <returns>Dataset filled with requested data</returns>
    ''' <remarks></remarks>
    Public Function MakeCustomQuery(ByVal search_criteria As String, _
                                    ByVal ParamArray PropertiesToLoad() As String) As DataSet
        ' search_criteria is placed after WHERE exactly as given, with no quoting. For example,
        ' objectClass='group' with no properties gives SELECT ADsPath FROM 'base' WHERE
        ' objectClass='group'.
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("SearchDS")
        Dim i As Integer
        Dim oTbl As DataTable = New DataTable("SearchTbl")
        Dim props As String
        Dim Command_line As String = String.Empty
        oDs.Tables.Add(oTbl)
        For i = PropertiesToLoad.GetLowerBound(0) To PropertiesToLoad.GetUpperBound(0)
            props = props & PropertiesToLoad(i) & ","
            oTbl.Columns.Add(PropertiesToLoad(i), GetType(Object))
        Next
        'Remove last comma
        props = If(props Is Nothing, "ADsPath", props.Remove(props.Length - 1, 1))
        'Build command
        Command_line = "SELECT " & props & " FROM '" & _LDAPConnString & "' WHERE " & search_criteria
        'Set command text
        Comm_DirectoryOleDb.CommandText = Command_line
        Comm_DirectoryOleDb.CommandType = CommandType.Text
        'Execute command and fill datatable
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)
        Return oDs
    End Function

    Public Function MakeCustomQuery(ByVal search_criteria As String, _
                                    ByVal search_path As String, _
                                    ByVal search_by_presented_path As Boolean, _
                                    ByVal ParamArray PropertiesToLoad() As String) As DataSet
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("SearchDS")
        Dim i As Integer
        Dim oTbl As DataTable = New DataTable("SearchTbl")
        Dim props As String
        Dim Command_line As String = String.Empty
        oDs.Tables.Add(oTbl)
        For i = PropertiesToLoad.GetLowerBound(0) To PropertiesToLoad.GetUpperBound(0)
            props = props & PropertiesToLoad(i) & ","
            oTbl.Columns.Add(PropertiesToLoad(i), GetType(Object))
        Next
        'Remove last comma
        props = If(props Is Nothing, "ADsPath", props.Remove(props.Length - 1, 1))
        'Build command
        If search_by_presented_path Then
            ' When the flag is set, the caller's path replaces the instance's search base for this
            ' query only.
            Command_line = "SELECT " & props & " FROM '" & search_path & "' WHERE " & search_criteria
        Else
            Command_line = "SELECT " & props & " FROM '" & _LDAPConnString & "' WHERE " & search_criteria
        End If
        'Set command text
        Comm_DirectoryOleDb.CommandText = Command_line
        Comm_DirectoryOleDb.CommandType = CommandType.Text
        'Execute command and fill datatable
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)
        Return oDs
    End Function


    ''' <summary>
    ''' Like MakeCustomQuery, but the caller's criteria are joined with AND after
    ''' objectClass='user', so an OR in them needs parentheses to stay within that class. A blank
    ''' table name falls back to SearchTbl.
    ''' </summary>
    Public Function SearchUser(ByVal search_criteria As String, _
                                ByVal ResultTableName As String, _
                                ByVal ParamArray PropertiesToLoad() As String) As DataSet
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("SearchDS")
        Dim i As Integer
        Dim oTbl As DataTable = New DataTable
        Dim props As String
        Dim Command_line As String = String.Empty
        If ResultTableName.Trim = String.Empty Then
            oTbl.TableName = "SearchTbl"
        Else
            oTbl.TableName = ResultTableName.Trim
        End If
        oDs.Tables.Add(oTbl)
        For i = PropertiesToLoad.GetLowerBound(0) To PropertiesToLoad.GetUpperBound(0)
            props = props & PropertiesToLoad(i) & ","
            oTbl.Columns.Add(PropertiesToLoad(i), GetType(Object))
        Next
        props = If(props Is Nothing, "ADsPath", props.Remove(props.Length - 1, 1))
        Command_line = "SELECT " & props & " FROM '" & _LDAPConnString & "' WHERE objectClass='user' and " & search_criteria
        Comm_DirectoryOleDb.CommandText = Command_line
        Comm_DirectoryOleDb.CommandType = CommandType.Text
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)
        Return oDs
    End Function

    ''' <summary>
    ''' Searches user(s) in directory by Firstname, Lastname and Given Name. The only limitation is that 
    ''' function tries to return data from convenience.
    ''' Client has to take care about data source
    ''' </summary>
    ''' <param name="cn">CN</param>
    ''' <param name="givenName">Given Name</param>
    ''' <param name="sn">Surname</param>
    ''' <param name="PropertiesToLoad">List of OA properties to load</param>
    ''' <returns>Dataset filled with requested data</returns>
    ''' <remarks></remarks>
    Public Function SearchUserByCN(ByVal cn As String, _
                                    ByVal givenName As String, _
                                    ByVal sn As String, _
                                    ByVal ParamArray PropertiesToLoad() As String) As DataSet
        ' cn is always required as an exact match, and givenName and sn narrow the search only
        ' when they are not blank after trimming. For example, Ann Lee, a blank givenName and Lee
        ' give WHERE objectClass='user' and cn='Ann Lee' and sn='Lee'.
        Dim Adapt_DirectoryOleDb As OleDbDataAdapter = New OleDbDataAdapter
        Dim Comm_DirectoryOleDb As OleDbCommand = oConn.CreateCommand
        Dim oDs As DataSet = New DataSet("SearchDS")
        Dim i As Integer
        Dim oTbl As DataTable = New DataTable("SearchTbl")
        Dim props As String
        Dim Command_line As String = String.Empty
        oDs.Tables.Add(oTbl)
        For i = PropertiesToLoad.GetLowerBound(0) To PropertiesToLoad.GetUpperBound(0)
            props = props & PropertiesToLoad(i) & ","
            oTbl.Columns.Add(PropertiesToLoad(i), GetType(Object))
        Next
        'Remove last comma
        props = If(props Is Nothing, "ADsPath", props.Remove(props.Length - 1, 1))
        'Build command
        Command_line = "SELECT " & props & " FROM '" & _LDAPConnString & "' WHERE objectClass='user' and cn='" & Replace(cn, "'", "''") & "'"
        If givenName.Trim <> String.Empty Then
            Command_line &= " and givenName='" & Replace(givenName, "'", "''") & "'"
        End If
        If sn.Trim <> String.Empty Then
            Command_line &= " and sn='" & Replace(sn, "'", "''") & "'"
        End If
        'Set command text
        Comm_DirectoryOleDb.CommandText = Command_line
        Comm_DirectoryOleDb.CommandType = CommandType.Text
        'Execute command and fill datatable
        Adapt_DirectoryOleDb.SelectCommand = Comm_DirectoryOleDb
        Adapt_DirectoryOleDb.Fill(oDs, oTbl.TableName)


        Return oDs
    End Function

    ''' <summary>
    ''' Closes the shared connection if it is open; a second call finds it Closed and does nothing.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If (Not (oConn) Is Nothing AndAlso oConn.State <> ConnectionState.Closed) Then
            oConn.Close()
        End If
    End Sub

#End Region

End Class
