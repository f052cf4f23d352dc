' Declares a Command class with no members, in a file that imports the ADODB namespace.
Imports ADODB
Public Class Command
End Class
