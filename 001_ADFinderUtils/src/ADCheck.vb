Option Explicit On 
Option Strict On

Imports System.Web
Imports System
Imports System.DirectoryServices

''' <summary>
''' Wraps directory lookups for one user: an IsAuthenticated or AuthenticateUser call finds the
''' user, stores the entry and CN in fields, and later calls read attributes and group membership
''' from that stored state.
''' </summary>
Public Class ADCheck
    Implements IADCheck


#Region " Constructors "

    ''' <summary>
    ''' Searches start at the given LDAP path; the parameterless constructor takes the root path
    ''' from ConfigReader instead.
    ''' </summary>
    Public Sub New(ByVal path As String)
        _LDAPPath = path
    End Sub

    Public Sub New()
        _LDAPPath = ConfigReader.ADRootPath
    End Sub

#End Region

#Region " Private variables "

    ''' <summary>
    ''' Must be non-blank before CheckIfExist runs, or it throws an ADException.
    ''' </summary>
    Private _LDAPPath As String = String.Empty
    ''' <summary>
    ''' Refilled by MemberOf on each read of UserGroups.
    ''' </summary>
    Private _GroupsDS As DataSet = Nothing
    ''' <summary>
    ''' Set only when CheckIfExist finds a match; GetAttributes searches from this entry and throws
    ''' while it is Nothing.
    ''' </summary>
    Private _CurrentUser As DirectoryEntry
    ''' <summary>
    ''' Set only after a successful authentication call; checked by IsClassInitialized before
    ''' GetUserProperties and MemberOf.
    ''' </summary>
    Private _ClassInitialized As Boolean = False
    ''' <summary>
    ''' Holds the last "cn" value of the most recent match; a failed lookup leaves the earlier value
    ''' in place.
    ''' </summary>
    Private _UserCN As String = String.Empty

#End Region

#Region " Properties "

    Public WriteOnly Property LDAPPath() As String
        Set(ByVal Value As String)
            _LDAPPath = Value
        End Set
    End Property

    Public ReadOnly Property UserCN() As String
        Get
            Return _UserCN
        End Get
    End Property

    ''' <summary>
    ''' Each read runs a new membership query for the stored CN, and throws unless authentication
    ''' succeeded first.
    ''' </summary>
    Public ReadOnly Property UserGroups() As DataSet
        Get
            MemberOf(_UserCN)
            Return _GroupsDS
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Only the user name from the certificate is passed, so CheckIfExist uses its defaults: a
    ''' lookup by cn with the configured service account. Every exception, including the empty-CN
    ''' one thrown here, ends in False.
    ''' </summary>
    Public Function IsAuthenticated(ByVal cert As HttpClientCertificate) As Boolean Implements IADCheck.IsAuthenticated
        Dim Result As Boolean = False

        Try
            Result = CheckIfExist(ParseCertificate(cert))

            If Result = True Then
                If _UserCN = String.Empty Then
                    Throw New ADException("CN not found. can't be ...", Constants.ERROR_EMPTY_VALUE)
                Else
                    _ClassInitialized = True
                End If
            End If

            Return Result

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsAuthenticated(ByVal username As String, Optional ByVal password As String = Nothing, Optional ByVal Domain As String = "", Optional ByVal select_flag As Constants.ADSIAccountSelectFlag = Constants.ADSIAccountSelectFlag.UPN) As Boolean Implements IADCheck.IsAuthenticated
        Dim Result As Boolean = False

        Try
            Result = CheckIfExist(username, password, Domain, select_flag)

            If Result = True Then
                If _UserCN = String.Empty Then
                    Throw New ADException("CN not found. can't be ...", Constants.ERROR_EMPTY_VALUE)
                Else
                    _ClassInitialized = True
                End If
            End If

            Return Result

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each requested attribute becomes one entry in the returned collection, in the order given.
    ''' Multiple values are joined into one string.
    ''' </summary>
    Public Function GetAttributes(ByVal LoadByAttribute As String, ByVal ParamArray AttributesArr() As String) As CustCollection
        If _CurrentUser Is Nothing Then
            Throw New ADException("User is not authenticated. First call IsAuthenticated method.", Constants.ERROR_USER_NOT_AUTHENTICATED)
        End If

        Dim dSearch As New DirectorySearcher(_CurrentUser)
        Dim Retrieved As SearchResult
        Dim varCollection As CustCollection = New CustCollection
        Dim colData As Object
        Dim sbValue As New Text.StringBuilder(String.Empty)

        Dim startPoint, endPoint, y As Integer

        ' Finds the stored user again by matching the first value of LoadByAttribute on that
        ' user's own entry.
        dSearch.Filter = (LoadByAttribute & "=" & CStr(_CurrentUser.Properties(LoadByAttribute)(0)))

        For y = 0 To AttributesArr.GetUpperBound(0)
            dSearch.PropertiesToLoad.Add(AttributesArr(y))
        Next

        Retrieved = dSearch.FindOne
        For y = 0 To AttributesArr.GetUpperBound(0)
            If Not Retrieved.Properties(AttributesArr(y)) Is Nothing Then
                For Each colData In Retrieved.Properties(AttributesArr(y))
                    ' The search for "=" starts at index 1, so an "=" in the first position is not
                    ' treated as a separator.
                    startPoint = CStr(colData).IndexOf("=", 1)
                    endPoint = CStr(colData).IndexOf(",", 1)
                    ' A comma escaped as "\," belongs to the name; a value with no comma ends there.
                    Do While endPoint > 0 AndAlso CStr(colData).Chars(endPoint - 1) = "\"c
                        endPoint = CStr(colData).IndexOf(",", endPoint + 1)
                    Loop
                    If endPoint = -1 Then endPoint = CStr(colData).Length
                    ' A value without "=" is appended whole with no separator. A DN-like value
                    ' keeps only the text of its first component and is followed by "|". For
                    ' example, "CN=Sales\, East,OU=Groups" gives startPoint 2 and endPoint 15
                    ' after skipping the escaped comma at 9, which yields "Sales, East|".
                    If startPoint = -1 Then
                        sbValue.Append(CStr(colData))
                    Else
                        sbValue.Append(CStr(colData).Substring((startPoint + 1), (endPoint - startPoint - 1)).Replace("\,", ","))
                        sbValue.Append("|")
                    End If
                Next
            End If
            ' An attribute with no values is still added, holding an empty string.
            varCollection.Add(AttributesArr(y), sbValue.ToString)
            ' Clears the builder so the next attribute's values do not carry over.
            sbValue.Remove(0, sbValue.Length)
        Next

        Return varCollection
    End Function

    ''' <summary>
    ''' Unlike IsAuthenticated, this method lets ADException from empty input or a failed search
    ''' reach the caller, and it fills the CN from a second attribute read instead of the search
    ''' result.
    ''' </summary>
    Public Function AuthenticateUser(ByVal LoginName As String, ByVal Password As String, ByVal UserDomain As String) As Boolean Implements IADCheck.AuthenticateUser
        Dim loginCollection As CustCollection

        If LoginName.Trim = String.Empty Then
            Throw New ADException("Login name can't be empty string.", Constants.ERROR_EMPTY_VALUE)
        End If

        If Password.Trim = String.Empty Then
            Throw New ADException("Password can't be empty string.", Constants.ERROR_EMPTY_VALUE)
        End If

        If CheckIfExist(LoginName, Password, UserDomain, Constants.ADSIAccountSelectFlag.UPN) Then
            If Not _CurrentUser Is Nothing Then
                _ClassInitialized = True
                ' The flag must be set before this line's values are used later; GetAttributes
                ' itself needs only _CurrentUser.
                loginCollection = GetAttributes("samAccountName", "CN")
                _UserCN = CStr(loginCollection("CN").Value)

                Return True
            Else
                Return False
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Throws unless authentication succeeded; then reads the requested attributes of the user
    ''' matched by samAccountName.
    ''' </summary>
    Public Function GetUserProperties(ByVal ParamArray PropertiesToLoad() As String) As CustCollection Implements IADCheck.GetUserProperties
        IsClassInitialized()
        Return GetAttributes("samAccountName", PropertiesToLoad)
    End Function

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Takes the text after the last ";" in SubjectCN, so "a;b" gives "b". Without a ";" the
    ''' untrimmed SubjectCN is returned, and a blank SubjectCN gives an empty string, which
    ''' CheckIfExist rejects.
    ''' </summary>
    Protected Overridable Function ParseCertificate(ByVal cert As HttpClientCertificate) As String
        Dim UserName As String = String.Empty

        If cert.Item("SubjectCN").Trim() <> String.Empty Then
            Dim arr As String() = cert.Item("SubjectCN").Trim().Split(New [Char]() {";"c})

            If arr.Length > 1 Then
                UserName = arr(arr.Length - 1)
            Else
                UserName = cert.Item("SubjectCN")
            End If
        End If

        Return UserName
    End Function

    ''' <summary>
    ''' Runs one search from the configured path. On a match it stores the entry and CN for the
    ''' other methods; the default flag here is CN, while the public overloads default to UPN.
    ''' </summary>
    Protected Overridable Function CheckIfExist(ByVal username As String, Optional ByVal password As String = Nothing, Optional ByVal Domain As String = "", Optional ByVal select_flag As Constants.ADSIAccountSelectFlag = Constants.ADSIAccountSelectFlag.CN) As Boolean
        Dim CurrentUser As New DirectoryEntry()
        Dim Retrieved As SearchResult
        Dim dSearch As New DirectorySearcher(CurrentUser)

        If _LDAPPath.Trim() = String.Empty Then
            'Throw exception - LDAP path is empty
            Throw New ADException("Initialization LDAP path was not presented.", Constants.ERROR_EMPTY_VALUE)
        End If

        If username.Trim() = String.Empty Then
            'Throw exception - username is empty
            Throw New ADException("Username can't be empty.", Constants.ERROR_EMPTY_VALUE)
        End If

        ' The credentials set below are the ones used for the bind that FindOne performs.
        CurrentUser.Path = _LDAPPath

        ' Only a call without a password looks the user up with the account of ADConfig.xml; a
        ' password given empty authenticates no one.
        If password Is Nothing Then
            CurrentUser.Username = ConfigReader.ADUsername
            CurrentUser.Password = ConfigReader.ADpassword

            If select_flag = Constants.ADSIAccountSelectFlag.CN Then
                dSearch.Filter = "cn=" + EscapeLdapFilter(username)
            Else
                dSearch.Filter = "userPrincipalName=" + EscapeLdapFilter(username)
            End If
        ElseIf password = String.Empty Then
            Return False
        Else
            ' With a password the filter is always userPrincipalName, whatever select_flag says.
            CurrentUser.Username = Domain & "\" & username
            CurrentUser.Password = password
            dSearch.Filter = "userPrincipalName=" + EscapeLdapFilter(username)
        End If

        ' Only cn is read from the result; the full entry comes from GetDirectoryEntry.
        dSearch.PropertiesToLoad.Add("cn")
        dSearch.PropertiesToLoad.Add("SAMAccountName")

        Retrieved = dSearch.FindOne()

        Dim obj As Object

        If Not Retrieved Is Nothing Then
            ' If "cn" has several values, the last one wins.
            If Not Retrieved.Properties("cn") Is Nothing Then
                For Each obj In Retrieved.Properties("cn")
                    _UserCN = CStr(obj)
                Next
            End If

            _CurrentUser = Retrieved.GetDirectoryEntry
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Guards members that need a prior successful authentication, throwing the not-authenticated
    ''' error code.
    ''' </summary>
    Private Sub IsClassInitialized()
        If Not Me._ClassInitialized Then
            Throw New ADFinder.Utils.ADException("Class not initialized or user is not authenticated. Call IsAuthenticated method before any class activity.", Constants.ERROR_USER_NOT_AUTHENTICATED)
        End If
    End Sub

    ''' <summary>
    ''' The query runs over OLE DB with the service account, not the user's credentials.
    ''' </summary>
    Protected Overridable Sub MemberOf(ByVal username As String)
        IsClassInitialized()
        Dim CommandOLE As OLEDBConn = New OLEDBConn(_LDAPPath.Trim(), ConfigReader.ADUsername, ConfigReader.ADpassword)
        _GroupsDS = CommandOLE.GetMemberOfDS(username)
    End Sub

    ''' <summary>
    ''' Escapes the characters that have special meaning in an LDAP search filter as "\" plus two
    ''' hex digits. For example, "a*b" becomes "a\2ab", so user input cannot widen or restructure
    ''' the filter.
    ''' </summary>
    Private Shared Function EscapeLdapFilter(ByVal value As String) As String
        Dim sb As New Text.StringBuilder(String.Empty)
        For Each ch As Char In value
            Select Case ch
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
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

#End Region

End Class

''' <summary>
''' Carries a numeric code from Constants next to the message so callers can tell failure kinds
''' apart.
''' </summary>
Public Class ADException
    Inherits ApplicationException

    Private _ErrorNumber As Integer

    ''' <summary>
    ''' Gives names to some of the Constants error numbers; the constructors take a plain Integer,
    ''' so any number can be stored.
    ''' </summary>
    Public Enum ADErrorCode As Integer
        ErrorOpeningConnection = Constants.ERROR_CANT_OPEN_OLEDB_CONNECTION
        ADFinderConfigurationError = Constants.ERROR_EMPTY_VALUE
        NotSupported = Constants.ERROR_NOT_SUPPORTD
    End Enum

    Public Sub New(ByVal Message As String, ByVal ErrNum As Integer)
        MyBase.New(Message, Nothing)
        _ErrorNumber = ErrNum
    End Sub

    Public Sub New(ByVal Message As String, ByVal ErrNum As Integer, ByVal innerException As Exception)
        MyBase.New(Message, innerException)
        _ErrorNumber = ErrNum
    End Sub

    Public ReadOnly Property ErrorNumber() As Integer
        Get
            Return _ErrorNumber
        End Get
    End Property

End Class
