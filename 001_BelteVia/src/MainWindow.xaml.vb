' Gives the partial MainWindow class a public string field, which stays Nothing until some code
' assigns it.
Imports JakMathLib
Imports JakUtils

Partial Class MainWindow
    Public EventLogStr As String
End Class
