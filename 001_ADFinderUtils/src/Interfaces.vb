' Declares two contracts for working with a directory, with signatures only. IADCheck is public
' and covers checking a user, by client certificate or by credentials, and reading user
' properties. IADNavigator is visible only inside its assembly. It holds an LDAP path and
' credentials as properties, alongside operations that create, change, move and delete users and
' objects.
Imports System.DirectoryServices
Imports System.Web
''' <summary>
''' Both IsAuthenticated overloads return a Boolean, so a caller learns only pass or fail, not why.
''' </summary>
Public Interface IADCheck
    ''' <summary>
    ''' The certificate type comes from System.Web, so this overload ties callers to ASP.NET request
    ''' objects.
    ''' </summary>
    Function IsAuthenticated(ByVal cert As HttpClientCertificate) As Boolean
    ''' <summary>
    ''' Password defaults to Nothing, Domain to an empty string and select_flag to UPN. A call with
    ''' only a username looks the user up with the account of ADConfig.xml; an empty password
    ''' authenticates no one.
    ''' </summary>
    Function IsAuthenticated(ByVal username As String, Optional ByVal password As String = Nothing, Optional ByVal Domain As String = "", Optional ByVal select_flag As Constants.ADSIAccountSelectFlag = Constants.ADSIAccountSelectFlag.UPN) As Boolean
    ''' <summary>
    ''' All three arguments are required here, unlike the optional parameters of the IsAuthenticated
    ''' overload.
    ''' </summary>
    Function AuthenticateUser(ByVal LoginName As String, ByVal Password As String, ByVal UserDomain As String) As Boolean
    ''' <summary>
    ''' ParamArray lets a caller pass zero or more property names as separate arguments.
    ''' </summary>
    Function GetUserProperties(ByVal ParamArray PropertiesToLoad() As String) As CustCollection
End Interface

''' <summary>
''' Friend access keeps these editing operations out of reach of code in other assemblies.
''' </summary>
Friend Interface IADNavigator

#Region "Properties"
    Property LdapPath() As String
    Property LdapUser() As String
    Property LdapPassword() As String
#End Region

    Function AddUser(ByVal cn As String) As Boolean
    ''' <summary>
    ''' SecurityContext defaults to FROM_CONFIG_FILE, so a call with only cn and Password uses that
    ''' context.
    ''' </summary>
    Function AddUser(ByVal cn As String, ByVal Password As String, Optional ByVal SecurityContext As Constants.ADSISecurityContext = Constants.ADSISecurityContext.FROM_CONFIG_FILE) As Boolean
    ''' <summary>
    ''' Attributes is a ParamArray and must come last, so the overloads are told apart by the
    ''' parameters before it.
    ''' </summary>
    Function AddUser(ByVal cn As String, ByVal Password As String, ByVal Location As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean
    Function AddUser(ByVal cn As String, ByVal Password As String, ByVal AccountStatus As Constants.ADSIAccountStatuses, ByVal AccountPasswordStatus As Constants.ADSIAccountPasswordStatuses, ByVal Location As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean
    ''' <summary>
    ''' Users are picked by filter_expression, while MoveObject and ModifyObject take an object path
    ''' instead.
    ''' </summary>
    Function ChangeUserPassword(ByVal filter_expression As String, ByVal NewPassword As String, ByVal SecurityContext As Constants.ADSISecurityContext) As Boolean
    Function GetUserCollection(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray PropertiesToLoad() As String) As CustCollection
    Function GetUserXML(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray PropertiesToLoad() As String) As System.Xml.XmlDocument
    Function ChangeUserProperties(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean
    Function DeleteUser(ByVal filter_expression As String, ByVal SecurityContext As Constants.ADSISecurityContext) As Boolean
    Function MoveObject(ByVal object_path As String, ByVal destination_path As String, ByVal SecurityContext As Constants.ADSISecurityContext) As Boolean
    Function ModifyObject(ByVal object_path As String, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean
    Function CreateObject(ByVal object_cn As String, ByVal object_path As String, ByVal object_type As Constants.ADSIObjectTypes, ByVal SecurityContext As Constants.ADSISecurityContext, ByVal ParamArray Attributes() As String) As Boolean
    ''' <summary>
    ''' Returns a path string from a cn, the same kind of value that object_path parameters take.
    ''' </summary>
    Function GetObjectPath(ByVal object_cn As String, ByVal SecurityContext As Constants.ADSISecurityContext) As String

End Interface
