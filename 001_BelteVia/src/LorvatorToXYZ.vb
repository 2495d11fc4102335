''' <summary>
''' BranelorToXYZ for the Lorvator TXT layout: the same points, read with ParseLorvator.
''' </summary>
Public Class LorvatorToXYZ
    Inherits BranelorToXYZ

    Friend Overrides Function ParseLine(ByVal InputLine As String) As ParsedScan
        Return ParseLorvator(InputLine)
    End Function

End Class
