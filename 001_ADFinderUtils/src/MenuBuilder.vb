' Builds an in-memory table of the groups under one application's organizational unit in Active
' Directory and uses it to decide whether a user may open a page. The constructor takes the root
' path and credentials from ConfigReader, creates the MenuTbl table and calls FillMenuDS.
' FillMenuDS locates the application's OU and adds one row per group holding its cn, path and url
' values. CheckUserRole then scans those rows for a url matching the page and checks the row's
' group name against the caller's membership table.
Imports System.DirectoryServices
Imports System.Data


Public Class MenuBuilder

    Private _AppLDAPPath As String = String.Empty
    Private _LDAPUser As String = String.Empty
    Private _LDAPPassword As String = String.Empty

    Private oMenuDS As DataSet
    Private oMenuTable As DataTable


#Region "Public methods"

    Public Sub New(ByVal ApplicationName As String)

        _AppLDAPPath = ConfigReader.MenuRootPath
        _LDAPUser = ConfigReader.ADUsername
        _LDAPPassword = ConfigReader.ADpassword

        oMenuDS = New DataSet("MenuDS")
        oMenuTable = New DataTable("MenuTbl")
        oMenuDS.Tables.Add(oMenuTable)

        oMenuTable.Columns.Add("group_name", GetType(String))
        oMenuTable.Columns.Add("ADsPath", GetType(String))
        ' Typed as Object because the directory property comes back either as a single value or as
        ' an array when the group has several urls; CheckUserRole handles both shapes.
        oMenuTable.Columns.Add("url", GetType(Object))

        oMenuDS.AcceptChanges()

        ' The directory searches run inside the constructor, so a failed lookup or a missing OU
        ' makes construction itself throw.
        FillMenuDS(ApplicationName)

    End Sub

    'Method to find out if the current user can access the current menu
    Public Function CheckUserRole(ByVal page_name As String, ByVal UserMember As DataSet) As Boolean

        Dim url As String = String.Empty
        Dim oRow As DataRow
        Dim oArray As Array

        For Each oRow In oMenuDS.Tables("MenuTbl").Rows
            ' Multi-valued urls are matched with Array.IndexOf, an exact case-sensitive
            ' comparison, while a single url is compared ignoring case; page Orders.aspx matches a
            ' single url orders.aspx but not the same value inside an array.
            If oRow("url").GetType Is GetType(Object()) Then
                oArray = oRow("url")
                If Array.IndexOf(oArray, page_name) > -1 Then
                    ' Needs a cn column in the first table of UserMember; single quotes in the
                    ' group name are doubled so a name like Sales'EU stays one string literal in
                    ' the Select expression.
                    If UserMember.Tables(0).Select("cn='" & Replace(CStr(oRow("group_name")), "'", "''") & "'").Length > 0 Then
                        Return True
                    End If
                End If

            ElseIf Not IsDBNull(oRow("url")) Then
                url = CStr(oRow("url"))
                If (String.Compare(url, page_name, True) = 0) Then
                    If UserMember.Tables(0).Select("cn='" & Replace(CStr(oRow("group_name")), "'", "''") & "'").Length > 0 Then
                        Return True
                    End If
                End If
            End If
        Next

        ' Reached only when no row both lists the page and names a group found in the membership
        ' table.
        Return False
    End Function

    Public ReadOnly Property ApplicationRolesDS() As DataSet
        Get
            Return oMenuDS
        End Get
    End Property
#End Region

#Region "Private methods"

    'Method to create a Menu dataset
    Private Sub FillMenuDS(ByVal ApplicationName As String)
        Dim ssLDAP As SearchResultCollection
        Dim Src As SearchResult
        Dim rowMenu As DataRow
        Dim oEntry As New DirectoryEntry
        Dim oSearcher As New DirectorySearcher(oEntry)

        oEntry.Path = _AppLDAPPath
        oEntry.Username = _LDAPUser
        oEntry.Password = _LDAPPassword
        ' The application name is escaped so characters such as * or ( match literally instead of
        ' widening or breaking the filter.
        oSearcher.Filter = "(&(objectClass=organizationalUnit)(OU=" & EscapeLdapFilter(ApplicationName) & "))"
        Src = oSearcher.FindOne()
        If Src Is Nothing Then
            ' FindOne returns Nothing when no OU matches, and this is reported with the
            ' location-not-found error code.
            Throw New ADException(ApplicationName & " not found.", Constants.ERROR_LOCATION_NOT_FOUND)
        End If

        oEntry = Src.GetDirectoryEntry
        oEntry.Username = _LDAPUser
        oEntry.Password = _LDAPPassword
        oSearcher = New DirectorySearcher(oEntry)

        oSearcher.Filter = "(&(objectClass=group))"
        oSearcher.SearchScope = SearchScope.Subtree
        oSearcher.PropertiesToLoad.Add("url")
        oSearcher.PropertiesToLoad.Add("cn")
        oSearcher.CacheResults = True
        ' Searches the whole subtree below the application OU, so groups in nested OUs are
        ' included as well.
        ssLDAP = oSearcher.FindAll()

        For Each Src In ssLDAP
            oEntry = Src.GetDirectoryEntry
            rowMenu = oMenuTable.NewRow
            rowMenu("group_name") = oEntry.Properties("cn").Value
            rowMenu("ADsPath") = oEntry.Path
            rowMenu("url") = oEntry.Properties("url").Value
            oMenuTable.Rows.Add(rowMenu)
        Next

        ' Marks the new rows unchanged so the DataSet carries no pending changes.
        oMenuDS.AcceptChanges()

    End Sub

    'Escapes the special characters of an LDAP search filter value
    Private Shared Function EscapeLdapFilter(ByVal value As String) As String
        If value Is Nothing Then Return value
        ' Backslash is replaced first, otherwise the backslashes added by the later replacements
        ' would be escaped again; for example Sales(EU)* becomes Sales\28EU\29\2a.
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

#End Region

End Class
