' Holds one scan record: a timestamp, a chainage in metres, a 3D origin with a heading, a
' diameter, centre and adjacent offsets relative to that origin, and a list of 2D profile points.
' ParseBranelor reads a comma-separated line and ParseSnam a space-separated line whose last token
' holds comma-separated point pairs. Each parser fills a fresh Scan and, once the timestamp has
' parsed, copies all of its fields into this instance through TempToScan. The absolute properties
' turn relative offsets into 3D points through GetAbsoluteFromRelative, using the origin, heading
' and diameter current at each read. Because a parse copies a new Scan's defaults, centre,
' adjacent offsets and diameter are zero after every completed parse.
Imports JakMathLib

Public Class Scan
    Private iTime As DateTime = DateTime.Now
    ''' <summary>
    ''' Chainage kept in metres; KilometricPost and MetricPost are two views of this one field.
    ''' </summary>
    Private iProgressive As Double = 0
    Private iOrigin As Point3D = New Point3D(0, 0, 0)
    Private iHeading As Double = 0
    Private iIsParsed As Boolean = False
    Private iDiam As Double = 0

    Private iCenter As Point2D = New Point2D(0, 0)
    ''' <summary>
    ''' Packs two values in one point: X is the left vertical offset and Y the right one, each
    ''' subtracted from the origin Z by the adjacent absolute properties.
    ''' </summary>
    Private iAdjSb As Point2D = New Point2D(0, 0)
    ''' <summary>
    ''' Nothing until a parse reaches TempToScan, so Points returns Nothing on a Scan that has never
    ''' been parsed.
    ''' </summary>
    Private iPoints As Collections.ObjectModel.Collection(Of Point3D)

    Public ReadOnly Property IsParsed As Boolean
        Get
            Return iIsParsed
        End Get
    End Property

    ''' <summary>
    ''' Returns the live collection, not a copy; each completed parse swaps in a new collection, so
    ''' a reference taken earlier stops reflecting this scan.
    ''' </summary>
    Public ReadOnly Property Points As Collections.ObjectModel.Collection(Of Point3D)
        Get
            Return iPoints
        End Get
    End Property

    Public Property Time As DateTime
        Get
            Return iTime
        End Get
        Set(value As DateTime)
            iTime = value
        End Set
    End Property

    ''' <summary>
    ''' Converts on every access, e.g. setting 1.25 stores 1250 and MetricPost then reads 1250.
    ''' </summary>
    Public Property KilometricPost As Double
        Get
            Return iProgressive / 1000
        End Get
        Set(value As Double)
            iProgressive = value * 1000
        End Set
    End Property
    Public Property MetricPost As Double
        Get
            Return iProgressive
        End Get
        Set(value As Double)
            iProgressive = value
        End Set
    End Property

    Public Property Heading As Double
        Get
            Return iHeading
        End Get
        Set(value As Double)
            iHeading = value
        End Set
    End Property

    Public Property OriginPoint As Point3D
        Get
            Return iOrigin
        End Get
        Set(value As Point3D)
            iOrigin = value
        End Set
    End Property

    Public Property CenterPipeRelative As Point2D
        Get
            Return iCenter
        End Get
        Set(value As Point2D)
            iCenter = value
        End Set
    End Property

    Public Property AdjacentLeftRelative As Double
        Get
            Return iAdjSb.X
        End Get
        Set(value As Double)
            iAdjSb.X = value
        End Set
    End Property

    Public Property AdjacentRightRelative As Double
        Get
            Return iAdjSb.Y
        End Get
        Set(value As Double)
            iAdjSb.Y = value
        End Set
    End Property


    ''' <summary>
    ''' Recomputed on every read, so changing origin or heading moves the result without any extra
    ''' call.
    ''' </summary>
    Public ReadOnly Property CenterPipeAbsolute As Point3D
        Get
            Return GetAbsoluteFromRelative(iCenter)
        End Get
    End Property

    ''' <summary>
    ''' The adjacent points lie half the diameter either side of the origin, the left one at minus
    ''' and the right one at plus; diameter 0.6 gives -0.3 and 0.3.
    ''' </summary>
    Public ReadOnly Property AdjacentLeftAbsolute As Point3D
        Get
            Return GetAbsoluteFromRelative(New Point2D(-(iDiam / 2), iAdjSb.X))
        End Get
    End Property

    ''' <summary>
    ''' With diameter zero, as after any parse, both adjacent points sit at the origin horizontally
    ''' and differ only in Z.
    ''' </summary>
    Public ReadOnly Property AdjacentRightAbsolute As Point3D
        Get
            Return GetAbsoluteFromRelative(New Point2D(iDiam / 2, iAdjSb.Y))
        End Get
    End Property

    Public Property PipeDiameter As Double
        Get
            Return iDiam
        End Get
        Set(value As Double)
            iDiam = value
        End Set
    End Property


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns False without touching this instance when the line has too few commas or its date
    ''' and time fail to parse; otherwise it overwrites every field and returns whether the origin
    ''' parsed.
    ''' </summary>
    Public Function ParseBranelor(InputLine As String, DateFormat As String, TimeFormat As String) As Boolean
        Dim TempScan As New Scan
        Dim culture = New Globalization.CultureInfo("en-GB")

        TempScan.iIsParsed = False
        TempScan.iPoints = New Collections.ObjectModel.Collection(Of Point3D)

        ' At least nine commas, so at least ten fields; a shorter line falls past End If and the
        ' function returns the default False.
        If InputLine.Count(Function(x) x = ",") > 8 Then
            Dim fields = InputLine.Split(",")
            ' Date and time fields are joined with one space to match the format string built the
            ' same way on the next line.
            Dim sdate = fields(0) & " " & fields(1)
            Try
                TempScan.iTime = DateTime.ParseExact(sdate, DateFormat & " " & TimeFormat, culture)
            Catch ex As ArgumentNullException
                TempScan.iTime = DateTime.Now
                ' Leaving here skips TempToScan, so this instance keeps whatever it held before.
                Exit Function
            Catch ex As FormatException
                TempScan.iTime = DateTime.Now
                Exit Function
            End Try

            Try
                ' A bad chainage silently becomes 0 and does not affect IsParsed.
                TempScan.iProgressive = Double.Parse(fields(2), culture)
            Catch ex As ArgumentNullException
                TempScan.iProgressive = 0
            Catch ex As FormatException
                TempScan.iProgressive = 0
            Catch ex As OverflowException
                TempScan.iProgressive = 0
            End Try

            ' The ok flags record whether each origin coordinate parsed; a failure in any one of
            ' them empties the point list and leaves IsParsed False.
            Dim x As Double, xok As Boolean
            Dim y As Double, yok As Boolean
            Dim z As Double, zok As Boolean

            Try
                x = Double.Parse(fields(3), culture)
                xok = True
            Catch ex As ArgumentNullException
                x = 0
                xok = False
            Catch ex As FormatException
                x = 0
                xok = False
            Catch ex As OverflowException
                x = 0
                xok = False
            End Try

            Try
                y = Double.Parse(fields(4), culture)
                yok = True
            Catch ex As ArgumentNullException
                y = 0
                yok = False
            Catch ex As FormatException
                y = 0
                yok = False
            Catch ex As OverflowException
                y = 0
                yok = False
            End Try

            Try
                z = Double.Parse(fields(5), culture)
                zok = True
            Catch ex As ArgumentNullException
                z = 0
                zok = False
            Catch ex As FormatException
                z = 0
                zok = False
            Catch ex As OverflowException
                z = 0
                zok = False
            End Try

            ' Z is stored negated, e.g. a field of 2.5 gives an origin Z of -2.5.
            TempScan.iOrigin = New Point3D(x, y, -z)

            Try
                TempScan.iHeading = Double.Parse(fields(6), culture)
            Catch ex As ArgumentNullException
                TempScan.iHeading = 0
            Catch ex As FormatException
                TempScan.iHeading = 0
            Catch ex As OverflowException
                TempScan.iHeading = 0
            End Try

            If xok And yok And zok Then
                ' For 13 fields, (13 - 8) / 2 = 2.5 rounds to 2 under Math.Round's default to-even
                ' rule; the loop then reads pairs 8-9 and 10-11 and field 12 is dropped.
                Dim pointCount As Integer = Math.Round((fields.Count - 8) / 2, 0)
                If pointCount > 0 Then
                    TempScan.Points.Clear()
                    ' Point pairs start at index 8, so field 7 is never read; an odd trailing
                    ' field is ignored because n stops at Count - 2.
                    For n = 8 To fields.Count - 2 Step 2
                        Try
                            x = Double.Parse(fields(n), culture)
                        Catch ex As ArgumentNullException
                            x = Double.NaN
                        Catch ex As FormatException
                            x = Double.NaN
                        Catch ex As OverflowException
                            x = Double.NaN
                        End Try
                        Try
                            y = Double.Parse(fields(n + 1), culture)
                        Catch ex As ArgumentNullException
                            y = Double.NaN
                        Catch ex As FormatException
                            y = Double.NaN
                        Catch ex As OverflowException
                            y = Double.NaN
                        End Try
                        ' An unparsable pair is skipped rather than failing the line, so IsParsed
                        ' can be True with an empty point list.
                        If Double.IsNaN(x) Or Double.IsNaN(y) Then
                            Continue For
                        Else
                            TempScan.Points.Add(New Point3D(x, y, 0))
                        End If
                    Next
                    TempScan.iIsParsed = True
                Else
                    TempScan.Points.Clear()
                End If
            Else
                TempScan.Points.Clear()
            End If

            ' Copies even when the origin failed, so this instance then holds zeroed coordinates,
            ' an empty list and IsParsed False.
            TempToScan(TempScan)
            Return TempScan.iIsParsed

        End If
    End Function


    ''' <summary>
    ''' Expects tokens in the order chainage, X, Y, Z, timestamp, heading, an unread token, then the
    ''' comma-separated points; returns False without changes if the shape or timestamp is wrong.
    ''' </summary>
    Public Function ParseSnam(InputLine As String) As Boolean
        Dim TempScan As New Scan
        Dim culture = New Globalization.CultureInfo("en-GB")

        TempScan.iIsParsed = False
        TempScan.iPoints = New Collections.ObjectModel.Collection(Of Point3D)

        ' Exactly seven spaces gives exactly eight tokens, so indices 0 to 7 below are always
        ' present.
        If InputLine.Count(Function(x) x = " ") = 7 Then
            Dim tokens = InputLine.Split(" ")
            ' A points token with no comma falls through and returns the default False, leaving
            ' this instance unchanged.
            If tokens(7).Count(Function(x) x = ",") > 0 Then
                Dim fields = tokens(7).Split(",")
                Try
                    ' The timestamp must be exactly 14 digits in year, month, day, hours, minutes,
                    ' seconds order.
                    TempScan.iTime = DateTime.ParseExact(tokens(4), "yyyyMMddHHmmss", culture)
                Catch ex As ArgumentNullException
                    TempScan.iTime = DateTime.Now
                    Exit Function
                Catch ex As FormatException
                    TempScan.iTime = DateTime.Now
                    Exit Function
                End Try

                Try
                    TempScan.iProgressive = Double.Parse(tokens(0), culture)
                Catch ex As ArgumentNullException
                    TempScan.iProgressive = 0
                Catch ex As FormatException
                    TempScan.iProgressive = 0
                Catch ex As OverflowException
                    TempScan.iProgressive = 0
                End Try

                Dim x As Double, xok As Boolean
                Dim y As Double, yok As Boolean
                Dim z As Double, zok As Boolean

                Try
                    x = Double.Parse(tokens(1), culture)
                    xok = True
                Catch ex As ArgumentNullException
                    x = 0
                    xok = False
                Catch ex As FormatException
                    x = 0
                    xok = False
                Catch ex As OverflowException
                    x = 0
                    xok = False
                End Try

                Try
                    y = Double.Parse(tokens(2), culture)
                    yok = True
                Catch ex As ArgumentNullException
                    y = 0
                    yok = False
                Catch ex As FormatException
                    y = 0
                    yok = False
                Catch ex As OverflowException
                    y = 0
                    yok = False
                End Try

                Try
                    z = Double.Parse(tokens(3), culture)
                    zok = True
                Catch ex As ArgumentNullException
                    z = 0
                    zok = False
                Catch ex As FormatException
                    z = 0
                    zok = False
                Catch ex As OverflowException
                    z = 0
                    zok = False
                End Try

                ' Unlike the BRANELOR format, Z is kept as read.
                TempScan.iOrigin = New Point3D(x, y, z)

                Try
                    TempScan.iHeading = Double.Parse(tokens(5), culture)
                Catch ex As ArgumentNullException
                    TempScan.iHeading = 0
                Catch ex As FormatException
                    TempScan.iHeading = 0
                Catch ex As OverflowException
                    TempScan.iHeading = 0
                End Try

                If xok And yok And zok Then
                    ' For 5 fields, 5 / 2 = 2.5 rounds to 2; the loop reads pairs 0-1 and 2-3 and
                    ' field 4 is dropped.
                    Dim pointCount As Integer = Math.Round(fields.Count / 2, 0)
                    If pointCount > 0 Then
                        TempScan.Points.Clear()
                        For n = 0 To fields.Count - 2 Step 2
                            Try
                                x = Double.Parse(fields(n), culture)
                            Catch ex As ArgumentNullException
                                x = Double.NaN
                            Catch ex As FormatException
                                x = Double.NaN
                            Catch ex As OverflowException
                                x = Double.NaN
                            Catch ex As Exception
                                x = Double.NaN
                            End Try
                            Try
                                y = Double.Parse(fields(n + 1), culture)
                            Catch ex As ArgumentNullException
                                y = Double.NaN
                            Catch ex As FormatException
                                y = Double.NaN
                            Catch ex As OverflowException
                                y = Double.NaN
                            Catch ex As Exception
                                y = Double.NaN
                            End Try
                            If Double.IsNaN(x) Or Double.IsNaN(y) Then
                                Continue For
                            Else
                                TempScan.Points.Add(New Point3D(x, y, 0))
                            End If
                        Next
                        TempScan.iIsParsed = True
                    Else
                        TempScan.Points.Clear()
                    End If
                Else
                    TempScan.Points.Clear()
                End If

                ' As in ParseBranelor, centre, adjacent offsets and diameter are reset to new-Scan
                ' defaults.
                TempToScan(TempScan)
                Return TempScan.iIsParsed

            End If
        End If
    End Function

    ''' <summary>
    ''' Places a relative point by moving Point.X as a range from the origin along heading plus 90,
    ''' passed through DegRad and BearingToAngle before RangeBearing uses it, then setting depth
    ''' from Point.Y.
    ''' </summary>
    Private Function GetAbsoluteFromRelative(Point As Point2D) As Point3D
        Dim p As Point3D
        Dim a As Double
        a = JakMathLib.BearingToAngle(DegRad(iHeading + 90))
        p = RangeBearing(iOrigin, Point.X, a)
        ' Replaces whatever Z RangeBearing produced; a positive Y lies below the origin, e.g.
        ' origin Z 5 and Y 0.2 give Z 4.8.
        p.Z = iOrigin.Z - Point.Y
        Return p
    End Function

    ''' <summary>
    ''' Copies all nine fields, including the points collection reference, so the temporary Scan's
    ''' list becomes this instance's list; always returns True.
    ''' </summary>
    Private Function TempToScan(TempScan As Scan) As Boolean
        iTime = TempScan.iTime
        iAdjSb = TempScan.iAdjSb
        iCenter = TempScan.iCenter
        iDiam = TempScan.iDiam
        iHeading = TempScan.iHeading
        iIsParsed = TempScan.iIsParsed
        iOrigin = TempScan.iOrigin
        iPoints = TempScan.iPoints
        iProgressive = TempScan.iProgressive
        Return True
    End Function

End Class
