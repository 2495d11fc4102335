Imports System.ComponentModel
Imports System.Globalization
Imports JakMathLib

''' <summary>
''' Writes one "X,Y,Z" line, with no header, for the absolute position of each point of each parsed
''' scan line, reading the input and output paths and "DXF" or "NO" from the argument array. With
''' "DXF" the same points also go to a DXF file beside the output, named as it with the extension
''' .dxf. Result is True once the loop finishes without cancellation and False otherwise.
''' </summary>
Public Class BranelorToXYZ
    Inherits BackgroundWorker

    Private Sub BgwBranelorToXYZ_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Me.DoWork
        Dim StrPosFile As String
        Dim NumLines As Integer
        Dim InputData() As String
        Dim StrOutFile As String
        Dim StrDxfFile As String
        Dim CultGbTime As CultureInfo
        Dim ProgressPercent As Integer
        Dim ProgressLast As Integer
        Dim PointLocal As Point2D
        Dim i As Integer
        Dim CurrentScan As ParsedScan
        Dim PointGlobal As Point3D
        Dim AngleLocal As Double
        Dim PointLine As Integer
        Dim StrX As String
        Dim StrY As String
        Dim StrZ As String
        InputData = CType(e.Argument, String())
        StrPosFile = InputData(0)
        StrOutFile = InputData(1)
        ' Nothing when no DXF is asked for; Using then opens and closes no file.
        StrDxfFile = Nothing
        If (InputData(2) = "DXF") Then
            StrDxfFile = IO.Path.ChangeExtension(StrOutFile, "dxf")
        End If
        ' On failure the method returns before any output file is opened.
        If (Not CountFileLines(StrPosFile, NumLines)) Then
            e.Result = False
            Exit Sub
        End If
        CultGbTime = CultureInfo.CreateSpecificCulture("en-GB")
        ProgressLast = 0
        Using StrCsv = New IO.StreamReader(StrPosFile)
            Using StrXyz = New IO.StreamWriter(StrOutFile), StrDxf = If(StrDxfFile Is Nothing, Nothing, New IO.StreamWriter(StrDxfFile))
                StrDxf?.Write("0" & vbCrLf & "SECTION" & vbCrLf & "2" & vbCrLf & "ENTITIES" & vbCrLf)
                ' The first input line is skipped as a header.
                StrCsv.ReadLine()
                For i = 1 To NumLines - 1
                    CurrentScan = ParseLine(StrCsv.ReadLine())
                    If (CurrentScan.IsParsed) Then
                        ' Point.X is a range along heading + 90 and Point.Y is measured down from
                        ' the origin Z, as in Scan.GetAbsoluteFromRelative of ValsaNo.
                        AngleLocal = BearingToAngle(DegRad(CurrentScan.Heading + 90))
                        For PointLine = 0 To CurrentScan.NoPoints - 1
                            PointLocal = CType(CurrentScan.Points.Item(PointLine), Point2D)
                            PointGlobal = RangeBearing(CurrentScan.Origin, PointLocal.X, AngleLocal)
                            PointGlobal.Z = CurrentScan.Origin.Z - PointLocal.Y
                            StrX = PointGlobal.X.ToString("0.000", CultGbTime)
                            StrY = PointGlobal.Y.ToString("0.000", CultGbTime)
                            StrZ = PointGlobal.Z.ToString("0.000", CultGbTime)
                            StrXyz.Write(StrX & "," & StrY & "," & StrZ & vbCrLf)
                            ' One POINT on layer 0, one code or value a line.
                            StrDxf?.Write("0" & vbCrLf & "POINT" & vbCrLf & "8" & vbCrLf & "0" & vbCrLf & "10" & vbCrLf & StrX & vbCrLf & "20" & vbCrLf & StrY & vbCrLf & "30" & vbCrLf & StrZ & vbCrLf)
                        Next
                    End If
                    ProgressPercent = CInt(Math.Round(i / NumLines * 100, 0))
                    If (ProgressPercent > ProgressLast) Then
                        ReportProgress(ProgressPercent)
                        ProgressLast = ProgressPercent
                    End If
                    If (CancellationPending) Then
                        e.Cancel = True
                        e.Result = False
                        ReportProgress(100, "Cancelled.")
                        Exit For
                    End If
                Next
                StrDxf?.Write("0" & vbCrLf & "ENDSEC" & vbCrLf & "0" & vbCrLf & "EOF" & vbCrLf)
                If (Not e.Cancel) Then
                    e.Result = True
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Parses one input line as BRANELOR CSV; LorvatorToXYZ overrides it for Lorvator TXT.
    ''' </summary>
    Friend Overridable Function ParseLine(ByVal InputLine As String) As ParsedScan
        Return ParseBranelor(InputLine)
    End Function

End Class
