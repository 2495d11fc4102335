' Converts a scan position file into a full CSV on a background thread, writing one row for each
' local point of each scan, with that point's global coordinates. DoWork takes the input and
' output paths from the worker argument and counts the input lines. It then streams the input line
' by line through the overridable ParseLine, so a subclass changes only the parsing and keeps the
' output layout. Progress goes out as whole percentages, and a pending cancellation stops the loop
' after the current line.
Imports System.ComponentModel
Imports System.Globalization
Imports JakMathLib
Imports ValsaNo

Public Class BranelorToFull
    Inherits BackgroundWorker

    Private Sub BgwBranelorToFull_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Me.DoWork
        Dim ParseSuccess As Boolean
        Dim StrPosFile As String
        Dim NumLines As Integer
        Dim InputData() As String
        Dim StrOutFile As String
        Dim CultGbTime As CultureInfo
        Dim ProgressPercent As Integer
        Dim ProgressLast As Integer
        Dim strOutLine As String
        Dim ScanHeading As Double
        Dim PointLocal As Point2D
        Dim i As Integer
        Dim CurrentScan As ParsedScan
        Dim PointGlobal As Point3D
        Dim ScanOrigin As Point3D
        Dim AngleLocal As Double
        Dim BearingGlobal As Double
        Dim PointLine As Integer
        ' The argument must be a string array with the input path at index 0 and the output path
        ' at index 1; any further items are ignored here.
        InputData = CType(e.Argument, String())
        StrPosFile = InputData(0)
        StrOutFile = InputData(1)
        ' If the lines cannot be counted, the worker returns False before opening either file, so
        ' no output file is created.
        ParseSuccess = CountFileLines(StrPosFile, NumLines)
        If (Not ParseSuccess) Then
            e.Result = False
            Exit Sub
        End If
        ' A fixed en-GB culture makes "0.000" always write a dot as the decimal separator,
        ' whatever the machine's culture, so numbers never contain a comma that would split a CSV
        ' column.
        CultGbTime = CultureInfo.CreateSpecificCulture("en-GB")
        strOutLine = ""
        ProgressLast = 0
        Using StrCsv = New IO.StreamReader(StrPosFile)
            Using StrFull = New IO.StreamWriter(StrOutFile)
                ' The input header line is read and discarded. The loop then reads NumLines - 1
                ' lines, which matches the data lines only if the count includes the header.
                StrCsv.ReadLine()
                strOutLine = "Date,Time,KP,Easting,Northing,Elevation,Heading,DeltaX,DeltaY,NoSection,NoPoint,PointX,PointY,PointZ" & vbCrLf
                StrFull.Write(strOutLine)
                For i = 1 To NumLines - 1
                    CurrentScan = ParseLine(StrCsv.ReadLine())
                    If (CurrentScan.IsParsed) Then
                        ScanHeading = CurrentScan.Heading
                        ScanOrigin = CurrentScan.Origin
                        For PointLine = 0 To CurrentScan.NoPoints - 1
                            PointLocal = CType(CurrentScan.Points.Item(PointLine), Point2D)
                            ' The bearing is the scan heading turned by 90 degrees, so points are
                            ' laid out at right angles to the heading. For example, heading 30
                            ' gives bearing 120, which DegRad and BearingToAngle turn into the
                            ' angle passed to RangeBearing, with the local X as the range from the
                            ' scan origin.
                            BearingGlobal = ScanHeading + 90
                            AngleLocal = BearingToAngle(DegRad(BearingGlobal))
                            PointGlobal = RangeBearing(ScanOrigin, PointLocal.X, AngleLocal)
                            strOutLine = CurrentScan.DateString & ","
                            strOutLine = strOutLine & CurrentScan.TimeString & ","
                            strOutLine = strOutLine & CurrentScan.KP.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & CurrentScan.Origin.X.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & CurrentScan.Origin.Y.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & CurrentScan.Origin.Z.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & CurrentScan.Heading.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & PointLocal.X.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & PointLocal.Y.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & i & ","
                            ' PointLine is zero-based, so NoPoint starts at 1.
                            strOutLine = strOutLine & PointLine + 1 & ","
                            strOutLine = strOutLine & PointGlobal.X.ToString("0.000", CultGbTime) & ","
                            strOutLine = strOutLine & PointGlobal.Y.ToString("0.000", CultGbTime) & ","
                            ' PointZ is ScanOrigin.Z minus the local Y, so a larger Y gives a lower
                            ' Z.
                            strOutLine = strOutLine & (ScanOrigin.Z - PointLocal.Y).ToString("0.000", CultGbTime) & vbCrLf
                            StrFull.Write(strOutLine)
                        Next
                    End If
                    ' Math.Round gives a whole percent, and a report goes out only when it rises,
                    ' so at most 100 reports are raised however long the file is. For example,
                    ' with 400 lines, i = 3 gives 0.75, which rounds to 1 and makes the first
                    ' report.
                    ProgressPercent = CInt(Math.Round(i / NumLines * 100, 0))
                    If (ProgressPercent > ProgressLast) Then
                        ReportProgress(ProgressPercent)
                        ProgressLast = ProgressPercent
                    End If
                    ' Cancellation is checked only after a whole line is written, and a cancelled
                    ' run leaves the rows written so far in the output file.
                    If (CancellationPending) Then
                        e.Cancel = True
                        e.Result = False
                        ReportProgress(100, "Cancelled.")
                        Exit For
                    End If
                Next
                ' Result becomes True only when the loop ran to its end without cancellation.
                If (Not e.Cancel) Then
                    e.Result = True
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Parses one input line as BRANELOR CSV; LorvatorToFull overrides it for Lorvator TXT.
    ''' </summary>
    Friend Overridable Function ParseLine(ByVal InputLine As String) As ParsedScan
        Return ParseBranelor(InputLine)
    End Function

End Class
