Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The directory stand-in (stubs/ldap) with the sample directory, started once for the tests of
''' the "Directory" collection and stopped after them, and the library's ADConfig.xml naming it
''' with no account: the library then binds anonymously, the stand-in's integrated sign-in. (Mono's
''' LDAP client may crash closing a connection bound with a password, see README: the tests bind
''' with one only where authentication is what they test.)
''' The port is ADFINDER_TEST_VB_LDAP_PORT, 3391 when unset.
''' </summary>
Public Class DirectoryStandIn
    Implements IDisposable

    ' Where ConfigReader reads it (Environment.SystemDirectory is empty under Mono).
    Private ReadOnly _configFile As String = Environment.SystemDirectory & "\ADSIConfig\ADConfig.xml"

    Public ReadOnly Port As Integer

    Public Sub New()
        Dim value As String = Environment.GetEnvironmentVariable("ADFINDER_TEST_VB_LDAP_PORT")
        Port = If(String.IsNullOrEmpty(value), 3391, Integer.Parse(value))
        Run("start.sh", """" & RepoFile("stubs/ldap/sample.ldif") & """ " & Port)
        File.WriteAllText(_configFile,
            "<configSection xmlns=""http://www.cpandl.com"">" &
            "<ADUsername></ADUsername><ADPassword></ADPassword>" &
            "<MenuRootPath>" & Path & "</MenuRootPath><ADRootPath>" & Path & "</ADRootPath>" &
            "</configSection>")
    End Sub

    ''' <summary>The LDAP path of the sample domain.</summary>
    Public ReadOnly Property Path As String
        Get
            Return "LDAP://127.0.0.1:" & Port & "/DC=corp,DC=example"
        End Get
    End Property

    Private Shared Function RepoFile(relativePath As String) As String
        Dim dir As New DirectoryInfo(IO.Path.GetDirectoryName(GetType(DirectoryStandIn).Assembly.Location))
        While Not File.Exists(IO.Path.Combine(dir.FullName, "ADFinder.sln"))
            dir = dir.Parent
        End While
        Return IO.Path.Combine(dir.FullName, relativePath)
    End Function

    Private Shared Sub Run(script As String, arguments As String)
        Dim psi As New ProcessStartInfo("sh", """" & RepoFile("stubs/ldap/" & script) & """ " & arguments)
        psi.UseShellExecute = False
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
            If p.ExitCode <> 0 Then
                Throw New InvalidOperationException(script & " failed with exit code " & p.ExitCode)
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_configFile)
        Run("stop.sh", Port.ToString())
    End Sub

End Class

<CollectionDefinition("Directory")>
Public Class DirectoryCollection
    Implements ICollectionFixture(Of DirectoryStandIn)
End Class
