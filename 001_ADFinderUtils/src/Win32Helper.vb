Imports System.Globalization

''' <summary>
''' Language queries that Utils needs; answered from the .NET culture so that they work on every platform.
''' </summary>
Public NotInheritable Class Win32Helper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The language id of the user interface language (primary language in the low 10 bits).
    ''' </summary>
    Public Shared Function GetUserDefaultUILanguage() As Integer
        Return CultureInfo.CurrentUICulture.LCID
    End Function

End Class
