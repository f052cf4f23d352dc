''' <summary>
''' Exception carrying only a message, passed unchanged to the base Exception.
''' </summary>
Public Class ConfigurationReaderException
    Inherits Exception

    Public Sub New(ByVal e As String)
        MyBase.New(e)
    End Sub

End Class
