''' <summary>
''' BranelorToFull for the Lorvator TXT layout: the same rows, read with ParseLorvator.
''' </summary>
Public Class LorvatorToFull
    Inherits BranelorToFull

    Friend Overrides Function ParseLine(ByVal InputLine As String) As ParsedScan
        Return ParseLorvator(InputLine)
    End Function

End Class
