Imports System.Globalization
Imports JakMathLib
Imports ValsaNo

''' <summary>
''' Reads FILE line by line with ValsaNo's Scan, as BRANELOR with DATEFORMAT and TIMEFORMAT or else
''' in the space-separated layout, and prints each parsed line with its pipe centre at PIPEX, PIPEY.
''' </summary>
Module Program

    Sub Main(Args() As String)
        Dim CurrentScan As New Scan
        Dim Culture As CultureInfo
        Dim PipeCentre As Point2D
        Culture = CultureInfo.CreateSpecificCulture("en-GB")
        PipeCentre = New Point2D(Double.Parse(Args(3), Culture), Double.Parse(Args(4), Culture))
        For Each InputLine As String In IO.File.ReadLines(Args(0))
            If (CurrentScan.ParseBranelor(InputLine, Args(1), Args(2)) OrElse CurrentScan.ParseSnam(InputLine)) Then
                ' A parse resets the centre, so it is set again for each line.
                CurrentScan.CenterPipeRelative = PipeCentre
                Console.WriteLine(CurrentScan.Time.ToString("yyyy-MM-dd HH:mm:ss", Culture) &
                                  " KP " & CurrentScan.KilometricPost.ToString("0.000", Culture) &
                                  " origin " & PointText(CurrentScan.OriginPoint, Culture) &
                                  " heading " & CurrentScan.Heading.ToString("0.000", Culture) &
                                  " points " & CurrentScan.Points.Count &
                                  " centre " & PointText(CurrentScan.CenterPipeAbsolute, Culture))
            Else
                Console.WriteLine("Skipped: " & InputLine)
            End If
        Next
    End Sub

    Private Function PointText(Point As Point3D, Culture As CultureInfo) As String
        Return Point.X.ToString("0.000", Culture) & "," & Point.Y.ToString("0.000", Culture) & "," & Point.Z.ToString("0.000", Culture)
    End Function

End Module
