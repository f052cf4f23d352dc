''' <summary>
''' Holds flag values and codes only. The private constructor below prevents instances.
''' </summary>
Public Class Constants

#Region "Universal Constants"
    '**********************************
    ' USER FLAGS
    '**********************************
    Public Const UF_SCRIPT As Integer = &H1                                     '  the logon script executed. This value does not work with WinNT.
    Public Const UF_ACCOUNTDISABLE As Integer = &H2                             '  The account is disabled.
    Public Const UF_HOMEDIR_REQUIRED = &H8                                      '  The home folder is required. Note that this value is ignored in Windows 2000 and Windows NT, since the value of this flag is determined by the Domain Security Policy.
    Public Const UF_LOCKOUT As Integer = &H10                                   '  The account is temporarily locked. This flag cannot be cleared. If the value of the caller is such that this flag would be cleared, the other property values are set accordingly.
    Public Const UF_PASSWD_NOTREQD As Integer = &H20                            '  No password is required.
    Public Const UF_PASSWD_CANT_CHANGE As Integer = &H40                        '  The user can't change the password. This flag can be read, but not set directly. For more information and a code example that shows how to prevent a user from changing the password, see User Cannot Change Password.
    Public Const UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED As Integer = &H80           '  The user can send an encrypted password.
    Public Const UF_TEMP_DUPLICATE_ACCOUNT As Integer = &H100                   '  This is an account for users whose primary account is in another domain. This account provides user access to this domain, but not to any domain that trusts this domain. The User Manager refers to this account type as a local user account.
    Public Const UF_NORMAL_ACCOUNT As Integer = &H200                           '  This is a default account type that represents a typical user.
    Public Const UF_INTERDOMAIN_TRUST_ACCOUNT As Integer = &H800                '  This is a permit to trust account for a domain that trusts other domains.
    Public Const UF_WORKSTATION_TRUST_ACCOUNT As Integer = &H1000              '  This is a computer account for a computer that is a member of this domain. This flag is only meaningful when using the Active Directory Service Interface (ADSI) LDAP provider.
    Public Const UF_SERVER_TRUST_ACCOUNT As Integer = &H2000                    '  This is a about trust account for a back up domain controller that is a member of this domain. This flag is only meaningful when using the Active Directory Service Interface (ADSI) LDAP provider.
    ''' <summary>
    ''' The three trust-account bits combined: &amp;H800 Or &amp;H1000 Or &amp;H2000 = &amp;H3800.
    ''' Test it with (flags And UF_MACHINE_ACCOUNT_MASK) &lt;&gt; 0.
    ''' </summary>
    Public Const UF_MACHINE_ACCOUNT_MASK As Integer = (UF_INTERDOMAIN_TRUST_ACCOUNT Or _
     UF_WORKSTATION_TRUST_ACCOUNT Or _
     UF_SERVER_TRUST_ACCOUNT)
    ''' <summary>
    ''' Adds the temporary duplicate and normal account bits to the trust bits: &amp;H100 Or
    ''' &amp;H200 Or &amp;H3800 = &amp;H3B00. Mask before comparing, because other flags share the
    ''' same integer.
    ''' </summary>
    Public Const UF_ACCOUNT_TYPE_MASK As Integer = _
    (UF_TEMP_DUPLICATE_ACCOUNT Or _
     UF_NORMAL_ACCOUNT Or _
     UF_INTERDOMAIN_TRUST_ACCOUNT Or _
     UF_WORKSTATION_TRUST_ACCOUNT Or _
     UF_SERVER_TRUST_ACCOUNT)

    Public Const UF_DONT_EXPIRE_PASSWD As Integer = &H10000                     '  Represents the password, which should never expire on the account
    Public Const UF_MNS_LOGON_ACCOUNT As Integer = &H20000
    Public Const UF_SMARTCARD_REQUIRED As Integer = &H40000
    Public Const UF_TRUSTED_FOR_DELEGATION As Integer = &H80000
    Public Const UF_NOT_DELEGATED As Integer = &H100000
    Public Const UF_USE_DES_KEY_ONLY As Integer = &H200000
    Public Const UF_DONT_REQUIRE_PREAUTH As Integer = &H400000
    Public Const UF_PASSWORD_EXPIRED As Integer = &H800000
    Public Const UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION As Integer = &H1000000
#End Region

#Region "Authentication"
    ''' <summary>
    ''' Members are bit flags that may be combined with Or. ADS_USE_ENCRYPTION and ADS_USE_SSL both
    ''' equal &amp;H2, so a combined value cannot tell them apart.
    ''' </summary>
    Public Enum ADS_AUTHENTICATION_ENUM
        ADS_SECURE_AUTHENTICATION = &H1                 '         // use Kerberos if possible
        ADS_USE_SSL = &H2                               '         // use LDAP/SSL if possible
        ADS_READONLY_SERVER = &H4
        ADS_PROMPT_CREDENTIALS = &H8
        ADS_NO_AUTHENTICATION = &H10
        ADS_FAST_BIND = &H20
        ADS_USE_DELEGATION = &H100

        ADS_USE_ENCRYPTION = &H2
        ADS_USE_SIGNING = &H40
        ADS_USE_SEALING = &H80
        ADS_SERVER_BIND = &H200
        ''' <summary>
        ''' As a VB hex literal, &amp;H80000000 is the Integer -2147483648, the sign bit.
        ''' </summary>
        ADS_AUTH_RESERVED = &H80000000
    End Enum
#End Region

#Region "Errors"
    ''' <summary>
    ''' Codes run from -111 down to -118. A new code needs a value outside this range to stay
    ''' distinct.
    ''' </summary>
    Public Const ERROR_CANT_OPEN_OLEDB_CONNECTION As Integer = -111
    Public Const ERROR_USER_NOT_AUTHENTICATED As Integer = -112
    Public Const ERROR_WRONG_USERNAME_OR_PASSWORD As Integer = -113
    Public Const ERROR_EMPTY_VALUE As Integer = -114
    Public Const ERROR_USER_NOT_FOUND As Integer = -115
    Public Const ERROR_LOCATION_NOT_FOUND As Integer = -116
    Public Const ERROR_USER_ALREADY_EXISTS As Integer = -117
    Public Const ERROR_NOT_SUPPORTD As Integer = -118

#End Region

#Region "ADSI related constants"

    ''' <summary>
    ''' FROM_CONFIG_FILE is 0 and the next two take 1 and 2 by position. Inserting a member ahead of
    ''' them shifts their values.
    ''' </summary>
    Public Enum ADSISecurityContext
        FROM_CONFIG_FILE = 0
        IMPERSONATE_CURRENT_USER
        IMPERSONATE_CURRENT_USER_USING_SSL
    End Enum

    Public Enum ADSIObjectTypes
        OBJECT_GROUP = 1
        OBJECT_OU = 2


    End Enum
    ''' <summary>
    ''' These values are the UF_ constants above in decimal, for example 512 = &amp;H200 and
    ''' 16777216 = &amp;H1000000. Keep both lists in step.
    ''' </summary>
    Public Enum ADSIAccountStatuses
        ACCOUNT_DISABLE = 2
        NORMAL_ACCOUNT = 512
        INTERDOMAIN_TRUST_ACCOUNT = 2048
        WORKSTATION_TRUST_ACCOUNT = 4096
        SERVER_TRUST_ACCOUNT = 8192
        SMARTCARD_REQUIRED = 262144
        TRUSTED_FOR_DELEGATION = 524288
        NOT_DELEGATED = 1048576
        USE_DES_KEY_ONLY = 2097152
        TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = 16777216
    End Enum

    ''' <summary>
    ''' 32 = &amp;H20, 64 = &amp;H40 and 65536 = &amp;H10000, the same as the matching UF_ password
    ''' constants.
    ''' </summary>
    Public Enum ADSIAccountPasswordStatuses
        PASSWORD_NOT_REQUERED = 32
        CANT_CHANGE_PASSWORD = 64
        PASSWORD_NEVER_EXPIRES = 65536
    End Enum

    Public Enum ADSIAccountSelectFlag
        CN = 1
        UPN = 2

    End Enum
#End Region

    Private Sub New()
    End Sub

End Class
