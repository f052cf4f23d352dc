' Loads four Active Directory settings (account name, password, menu root path and directory root
' path) from an XML file under the Windows system directory and exposes them through shared
' read-only properties. The shared constructor runs once, before the first member access, builds a
' throwaway instance and calls ReadConfig. ReadConfig deserializes the file into ConfigElements
' and copies its fields into the shared backing fields. Nothing reloads the file, so the values
' stay fixed for the life of the application domain.
Option Explicit On 

Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Public Class ConfigReader

    ''' <summary>
    ''' Appended directly to Environment.SystemDirectory, so the leading backslash is needed; a
    ''' system directory ending in system32 gives ...\system32\ADSIConfig\ADConfig.xml.
    ''' </summary>
    Const CONFIG_FILE_NAME As String = "\ADSIConfig\ADConfig.xml"

    Private Shared _ADUsername As String = String.Empty
    Private Shared _ADPassword As String = String.Empty
    Private Shared _MenuRootPath As String = String.Empty
    Private Shared _ADRootPath As String = String.Empty


#Region "Public methods"

    ''' <summary>
    ''' Any exception here, such as a missing file, reaches callers as a TypeInitializationException
    ''' on first use, and the type stays unusable afterwards.
    ''' </summary>
    Shared Sub New()
        Dim cr As New ConfigReader
        cr.ReadConfig(Environment.SystemDirectory & CONFIG_FILE_NAME)
    End Sub

    Shared ReadOnly Property ADUsername() As String
        Get
            Return _ADUsername
        End Get
    End Property

    Shared ReadOnly Property ADpassword() As String
        Get
            Return _ADPassword
        End Get
    End Property

    Shared ReadOnly Property ADRootPath() As String
        Get
            Return _ADRootPath
        End Get
    End Property

    Shared ReadOnly Property MenuRootPath() As String
        Get
            Return _MenuRootPath
        End Get
    End Property

#End Region

#Region "Private methods"

    'Reads the configuration from this file system path.
    Private Sub ReadConfig(ByVal filename As String)

        ' Create an XmlSerializer for the ConfigElements type.
        Dim SerClass As New XmlSerializer(GetType(ConfigElements))
        ' Create the file steam
        Dim fsc As New FileStream(filename, FileMode.Open, _
           FileAccess.Read, FileShare.Read)
        Dim CE As ConfigElements
        Dim settings As New XmlReaderSettings
        ' A DOCTYPE in the file is skipped instead of processed, and with no resolver no external
        ' entity or schema is fetched while reading.
        settings.DtdProcessing = DtdProcessing.Ignore
        settings.XmlResolver = Nothing
        ' Read the xml file to get object
        Using fsc
            ' The root element must be configSection in the attribute's namespace or Deserialize
            ' throws; an absent child element leaves its field, and so its property, as Nothing
            ' rather than an empty string.
            CE = CType(SerClass.Deserialize(XmlReader.Create(fsc, settings)), ConfigElements)
        End Using
        SyncLock _ADUsername
            _ADUsername = CE.username
        End SyncLock
        SyncLock _ADPassword
            _ADPassword = CE.password
        End SyncLock
        SyncLock _MenuRootPath
            _MenuRootPath = CE.menu_root_path
        End SyncLock
        SyncLock _ADRootPath
            _ADRootPath = CE.ad_root_path
        End SyncLock

    End Sub

#End Region

    'The root element. The attributes used in serializing the class 
    '  demonstrate how to override the default element name and how to specify
    '  a namespace.
    <XmlRoot(Namespace:="http://www.cpandl.com", _
       ElementName:="configSection", IsNullable:=False)> _
    Public Class ConfigElements
        ''' <summary>
        ''' Each field maps to the child element named in its attribute, so renaming a field does
        ''' not change the file format.
        ''' </summary>
        <XmlElement("ADUsername")> Public username As String
        <XmlElement("ADPassword")> Public password As String
        <XmlElement("MenuRootPath")> Public menu_root_path As String
        <XmlElement("ADRootPath")> Public ad_root_path As String
    End Class


End Class
