Imports System.Globalization
Imports JakMathLib

Module Functions

#Region "Old"
    ''' <summary>
    ''' Returns False with LineCount 0 for an empty, missing or unreadable file. A count made before
    ''' an error is thrown away, not returned.
    ''' </summary>
    Function CountFileLines(ByVal InputFile As String, ByRef LineCount As Integer) As Boolean
        Dim iLineCount As Integer = 0

        Try
            Using reader As New IO.StreamReader(InputFile)
                While Not reader.EndOfStream
                    'read and discard the lines we dont need
                    reader.ReadLine()
                    ' ReadLine counts a last line with no line break, and a final line break adds
                    ' no empty line: "a\nb\n" and "a\nb" both give 2.
                    iLineCount = iLineCount + 1
                End While
            End Using
        Catch ex As AccessViolationException
            iLineCount = 0
        Catch ex As Exception
            iLineCount = 0
        End Try

        'did we count any lines
        If iLineCount > 0 Then
            LineCount = iLineCount
            Return True
        Else
            LineCount = 0
            Return False
        End If

    End Function

    ''' <summary>
    ''' BRANELOR layout, all comma separated: date, time, KP, origin X, Y, Z, heading, number of points,
    ''' then X,Y pairs from field 8. Returns True only when all three origin values parse and the
    ''' point count is above 0. KP, heading and count fall back to 0 when unreadable.
    ''' </summary>
    Function ParseBranelor(ByVal InputLine As String, ByRef iDate As String, ByRef iTime As String, ByRef KP As Double, _
                      ByRef Origin As JakMathLib.Point3D, ByRef Heading As Double, ByRef NoPoints As Integer, _
                      ByRef Points() As JakMathLib.Point3D) As Boolean

        'Creating the field separators, to parse the file line
        'It contains two levels of parsing:
        '1st level: ","   a comma discriminating all the entities
        '2st level: blank space " ", between the coordinates of the same entity, inside the array
        Dim charSeparators() As Char = New Char() {","}

        'Array with the elements of the line
        Dim strArray() As String = InputLine.Split(charSeparators)

        'Adding the data to the strutures
        'This is a Loop, to get the multiple points data from one single line 
        Dim I As Integer 'Variable counter
        Dim X As Double
        Dim Y As Double

        'variables for checking if we have a proper orign
        Dim XStatus As Boolean
        Dim YStatus As Boolean
        Dim ZStatus As Boolean

        ' Date and time are kept as raw text with no checking.
        iDate = strArray(0)
        iTime = strArray(1)

        'these can contain bad data so we need to trap errors
        'doesnt really matter if these are in error or not so we ignore success
        Try
            ' en-GB fixes '.' as the decimal mark, so "12.5" reads the same whatever the machine's
            ' regional settings are.
            KP = Double.Parse(strArray(2), CultureInfo.CreateSpecificCulture("en-GB"))
        Catch ex As Exception
            KP = 0
        End Try

        'if the origin contains errors then we cannot continue
        Try
            Origin.X = Double.Parse(strArray(3), CultureInfo.CreateSpecificCulture("en-GB"))
            XStatus = True
        Catch ex As Exception
            Origin.X = 0
            XStatus = False
        End Try

        Try
            Origin.Y = Double.Parse(strArray(4), CultureInfo.CreateSpecificCulture("en-GB"))
            YStatus = True
        Catch ex As Exception
            Origin.Y = 0
            YStatus = False
        End Try

        Try
            Origin.Z = Double.Parse(strArray(5), CultureInfo.CreateSpecificCulture("en-GB"))
            ZStatus = True
        Catch ex As Exception
            Origin.Z = 0
            ZStatus = False
        End Try
        'end paranoid

        Try
            Heading = Double.Parse(strArray(6), CultureInfo.CreateSpecificCulture("en-GB"))
        Catch ex As Exception
            Heading = 0
        End Try

        Try
            NoPoints = Integer.Parse(strArray(7), CultureInfo.CreateSpecificCulture("en-GB"))
        Catch ex As Exception
            NoPoints = 0
        End Try
        'paranoid

        'origin is the main thing so pass the line if that contains bad data
        If XStatus And YStatus And ZStatus Then
            ' Points is only resized when this is True. Otherwise the caller's array is left as it
            ' was, while KP, Origin and Heading have still been overwritten.
            If NoPoints > 0 Then
                'reinit the point array to the required size
                ReDim Points(NoPoints - 1)

                'zero the loop counter
                I = 0

                ' Pairs start at field 8. With 14 fields, J runs 8, 10, 12, giving three pairs. An
                ' odd field left at the end of the line is never read.
                For J As Integer = 8 To strArray.Count - 2 Step 2
                    'careful here we dont want to parse in all the data if the user has passed
                    'a line where the number of points is not consistent with the valid values in the line
                    'or where # of points contains bad data in the first place
                    Try
                        X = Double.Parse(strArray(J), CultureInfo.CreateSpecificCulture("en-GB"))
                        Y = Double.Parse(strArray(J + 1), CultureInfo.CreateSpecificCulture("en-GB"))

                        Points(I) = New JakMathLib.Point3D(X, Y, 0)
                        I = I + 1

                        ' Stops once NoPoints pairs are read, so any extra pairs in the line are
                        ' ignored.
                        If I >= NoPoints Then Exit For
                    Catch ex As Exception
                        ' A pair that fails to parse is skipped without advancing I. If fewer good
                        ' pairs exist than NoPoints, the slots at the end keep their default value
                        ' and True is still returned.
                        If I >= NoPoints Then Exit For
                    End Try
                Next J

                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lorvator layout, separated by single spaces: KP, X, Y, Z, date+time, heading, number of
    ''' points, then one field of comma-separated X,Y pairs. Two spaces in a row give an empty field
    ''' and shift every later index.
    ''' </summary>
    Function ParseLorvator(ByVal InputLine As String, ByRef iDate As String, ByRef iTime As String, ByRef KP As Double, _
                      ByRef Origin As JakMathLib.Point3D, ByRef Heading As Double, ByRef NoPoints As Integer, _
                      ByRef Points() As JakMathLib.Point3D) As Boolean
        'Creating the field separators, to parse the file line
        'It contains two levels of parsing:
        '1st level: ","   a comma discriminating all the entities
        '2st level: blank space " ", between the coordinates of the same entity, inside the array
        Dim charSeparators() As Char = New Char() {","}

        'Array with the elements of the line
        Dim strArray1() As String
        Dim strArray() As String

        'Adding the data to the strutures
        'This is a Loop, to get the multiple points data from one single line 
        Dim I As Integer 'Variable counter
        Dim X As Double
        Dim Y As Double

        Dim ParseString As String

        'variables for checking if we have a proper orign
        Dim XStatus As Boolean
        Dim YStatus As Boolean
        Dim ZStatus As Boolean

        'split first time on blank lines
        strArray1 = InputLine.Split(New Char() {" "c})

        ' Only field 7 holds coordinates. Anything after a further space is ignored.
        ParseString = strArray1(7)
        strArray = ParseString.Split(charSeparators)

        ' Field 4 must be at least 8 characters long. The first 8 become the date and the rest the
        ' time, so a 14-character field splits 8 + 6.
        iDate = strArray1(4).Substring(0, 8)
        iTime = strArray1(4).Substring(8)

        'these can contain bad data so we need to trap errors
        'doesnt really matter if these are in error or not so we ignore success
        Try
            ' Header fields here are split on spaces, not commas. Because of that, a comma in them
            ' is read as the en-GB thousands separator: "1,234.5" gives 1234.5.
            KP = Double.Parse(strArray1(0), CultureInfo.CreateSpecificCulture("en-GB"))
        Catch ex As Exception
            KP = 0
        End Try

        'if the origin contains errors then we cannot continue
        Try
            Origin.X = Double.Parse(strArray1(1), CultureInfo.CreateSpecificCulture("en-GB"))
            XStatus = True
        Catch ex As Exception
            Origin.X = 0
            XStatus = False
        End Try

        Try
            Origin.Y = Double.Parse(strArray1(2), CultureInfo.CreateSpecificCulture("en-GB"))
            YStatus = True
        Catch ex As Exception
            Origin.Y = 0
            YStatus = False
        End Try

        Try
            Origin.Z = Double.Parse(strArray1(3), CultureInfo.CreateSpecificCulture("en-GB"))
            ZStatus = True
        Catch ex As Exception
            Origin.Z = 0
            ZStatus = False
        End Try
        'end paranoid

        Try
            Heading = Double.Parse(strArray1(5), CultureInfo.CreateSpecificCulture("en-GB"))
        Catch ex As Exception
            Heading = 0
        End Try

        Try
            NoPoints = Integer.Parse(strArray1(6), CultureInfo.CreateSpecificCulture("en-GB"))
        Catch ex As Exception
            NoPoints = 0
        End Try
        'paranoid

        'origin is the main thing so pass the line if that contains bad data
        If XStatus And YStatus And ZStatus Then
            If NoPoints > 0 Then
                'reinit the point array to the required size
                ReDim Points(NoPoints - 1)

                'zero the loop counter
                I = 0

                ' The list field holds only coordinates, so the pairs start at 0 instead of 8.
                For J As Integer = 0 To strArray.Count - 2 Step 2
                    'careful here we dont want to parse in all the data if the user has passed
                    'a line where the number of points is not consistent with the valid values in the line
                    'or where # of points contains bad data in the first place

                    Try
                        X = Double.Parse(strArray(J), CultureInfo.CreateSpecificCulture("en-GB"))
                        Y = Double.Parse(strArray(J + 1), CultureInfo.CreateSpecificCulture("en-GB"))

                        Points(I) = New JakMathLib.Point3D(X, Y, 0)
                        I = I + 1

                        If I >= NoPoints Then Exit For
                    Catch ex As Exception
                        If I >= NoPoints Then Exit For
                    End Try
                Next J

                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region

#Region "New"
    ''' <summary>
    ''' Points holds Point2D items in an untyped list, so readers must cast. When NoPoints is 0,
    ''' Points still holds a single (0,0) placeholder, so use NoPoints, not Points.Count.
    ''' </summary>
    Structure ParsedScan
        Dim DateString As String
        Dim TimeString As String
        Dim KP As Double
        Dim Origin As JakMathLib.Point3D
        Dim Heading As Double
        Dim NoPoints As Integer
        Dim Points As ArrayList
        Dim IsParsed As Boolean
    End Structure

    ''' <summary>
    ''' Same field layout as the BRANELOR form above. IsParsed is True only when all three origin values
    ''' parse. NoPoints ends up as the number of pairs actually read, never the count written in the
    ''' line.
    ''' </summary>
    Function ParseBranelor(ByVal InputLine As String) As ParsedScan
        Dim iScan As ParsedScan = New ParsedScan
        ' Built once and reused for every field, so '.' is the decimal mark on any machine.
        Dim Culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")

        'Creating the field separators, to parse the file line
        'It contains two levels of parsing:
        '1st level: ","   a comma discriminating all the entities
        '2st level: blank space " ", between the coordinates of the same entity, inside the array
        Dim charSeparators() As Char = New Char() {","}

        'Array with the elements of the line
        Dim strArray() As String

        'Adding the data to the strutures
        'This is a Loop, to get the multiple points data from one single line 
        Dim indexY As Integer 'Variable counter
        Dim PointX As Double
        Dim PointY As Double

        'variable for Origin
        Dim OriginX As Double
        Dim OriginY As Double
        Dim OriginZ As Double

        'variables for checking if we have a proper orign
        Dim XStatus As Boolean
        Dim YStatus As Boolean
        Dim ZStatus As Boolean

        'split the line
        strArray = InputLine.Split(charSeparators)

        iScan.Points = New ArrayList

        'these can contain bad data so we need to trap errors
        'doesnt really matter if these are in error or not so we ignore success
        iScan.IsParsed = False
        iScan.DateString = strArray(0)
        iScan.TimeString = strArray(1)

        Try
            iScan.KP = Double.Parse(strArray(2), Culture)
        Catch ex As ArgumentNullException
            iScan.KP = 0
        Catch ex As FormatException
            iScan.KP = 0
        Catch ex As OverflowException
            iScan.KP = 0
        Catch ex As Exception
            iScan.KP = 0
        End Try

        'if the origin contains errors then we may be able to get other good data in the next part of the line
        'but we cannot plot the data for this bad line so set a logical in case we need later on
        Try
            OriginX = Double.Parse(strArray(3), Culture)
            XStatus = True
        Catch ex As ArgumentNullException
            OriginX = 0
            XStatus = False
        Catch ex As FormatException
            OriginX = 0
            XStatus = False
        Catch ex As OverflowException
            OriginX = 0
            XStatus = False
        Catch ex As Exception
            OriginX = 0
            XStatus = False
        End Try

        Try
            OriginY = Double.Parse(strArray(4), Culture)
            YStatus = True
        Catch ex As ArgumentNullException
            OriginY = 0
            YStatus = False
        Catch ex As FormatException
            OriginY = 0
            YStatus = False
        Catch ex As OverflowException
            OriginY = 0
            YStatus = False
        Catch ex As Exception
            OriginY = 0
            YStatus = False
        End Try

        ' The Z read here is stored negated in Origin, so 12.5 in the line becomes -12.5. The
        ' Lorvator layout keeps Z as read.
        Try
            OriginZ = Double.Parse(strArray(5), Culture)
            ZStatus = True
        Catch ex As ArgumentNullException
            OriginZ = 0
            ZStatus = False
        Catch ex As FormatException
            OriginZ = 0
            ZStatus = False
        Catch ex As OverflowException
            OriginZ = 0
            ZStatus = False
        Catch ex As Exception
            OriginZ = 0
            ZStatus = False
        End Try

        'invert the Z for bathy
        iScan.Origin = New Point3D(OriginX, OriginY, -OriginZ)
        'end paranoid

        'values of the "active heading" 
        Try
            iScan.Heading = Double.Parse(strArray(6), Culture)
        Catch ex As ArgumentNullException
            iScan.Heading = 0
        Catch ex As FormatException
            iScan.Heading = 0
        Catch ex As OverflowException
            iScan.Heading = 0
        Catch ex As Exception
            iScan.Heading = 0
        End Try

        'required to save this in case we have subsequent # of points errors
        'We DO NOT use the # of points in the header to create the arrays - we base that on the number of points in the lines
        'individual points can contain NaN
        Try
            iScan.NoPoints = Integer.Parse(strArray(7), Culture)
        Catch ex As ArgumentNullException
            iScan.NoPoints = 0
        Catch ex As FormatException
            iScan.NoPoints = 0
        Catch ex As OverflowException
            iScan.NoPoints = 0
        Catch ex As Exception
            iScan.NoPoints = 0
        End Try

        'now parse in all the points even if the number of points contains bogus data
        If XStatus And YStatus And ZStatus Then
            ' Integer division by "/" rounds half to even. For example, 14 fields give 3, 13 give
            ' 2.5 → 2, and 9 give 0.5 → 0. The value only decides whether the loop runs; it is
            ' replaced by Points.Count below.
            iScan.NoPoints = (strArray.Count - 8) / 2

            If iScan.NoPoints > 0 Then
                'reinit the point array to the required size
                'this is a list object so we start off with 0 
                iScan.Points.Clear()

                'parse in all the points
                For indexY = 8 To strArray.Count - 2 Step 2
                    'the data can contain various different issues so each point is checked for NaN
                    'and generally trap any other error om the data
                    Try
                        PointX = Double.Parse(strArray(indexY), Culture)
                    Catch ex As ArgumentNullException
                        PointX = Double.NaN
                    Catch ex As FormatException
                        PointX = Double.NaN
                    Catch ex As OverflowException
                        PointX = Double.NaN
                    Catch ex As Exception
                        PointX = Double.NaN
                    End Try

                    Try
                        PointY = Double.Parse(strArray(indexY + 1), Culture)
                    Catch ex As ArgumentNullException
                        PointY = Double.NaN
                    Catch ex As FormatException
                        PointY = Double.NaN
                    Catch ex As OverflowException
                        PointY = Double.NaN
                    Catch ex As Exception
                        PointY = Double.NaN
                    End Try

                    ' A pair where either value fails is dropped, not stored. A literal "NaN" in
                    ' the line also parses to NaN and is dropped. After a drop, a point's position
                    ' in Points no longer matches its position in the line.
                    If Double.IsNaN(PointX) Or Double.IsNaN(PointY) Then
                        'ignore
                    Else
                        iScan.Points.Add(New Point2D(PointX, PointY))
                    End If
                Next indexY

                'update actual number of points in the object - may not be equal to the number stated in the line
                iScan.NoPoints = iScan.Points.Count
            Else
                ' Placeholder so Points is never empty. NoPoints is 0 while Points.Count is 1, and
                ' IsParsed is still set True on this path.
                iScan.Points.Clear()
                iScan.Points.Add(New Point2D(0, 0))
                iScan.NoPoints = 0
            End If

            'mark as good
            iScan.IsParsed = True
        Else
            'bad line so add a dummy point to the object so as not to crash
            'we are marking this as bad though so the Points array will NOT be used
            iScan.Points.Clear()
            ' Same placeholder as above, but IsParsed stays False here.
            iScan.Points.Add(New Point2D(0, 0))
            iScan.NoPoints = 0
        End If

        ParseBranelor = iScan

    End Function

    ''' <summary>
    ''' Lorvator layout, as in the older form: space-separated header, with field 7 holding the
    ''' comma-separated X,Y pairs. Results are returned as in the BRANELOR form, except that Z keeps its
    ''' sign.
    ''' </summary>
    Function ParseLorvator(ByVal InputLine As String) As ParsedScan
        Dim iScan As ParsedScan = New ParsedScan
        Dim Culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-GB")

        'Creating the field separators, to parse the file line
        'It contains two levels of parsing:
        '1st level: ","   a comma discriminating all the entities
        '2st level: blank space " ", between the coordinates of the same entity, inside the array
        Dim charSeparators() As Char = New Char() {","}

        'Array with the elements of the line
        Dim strArray() As String
        Dim strArray1() As String

        'Adding the data to the strutures
        'This is a Loop, to get the multiple points data from one single line 
        Dim indexY As Integer 'Variable counter
        Dim PointX As Double
        Dim PointY As Double

        'variable for Origin
        Dim OriginX As Double
        Dim OriginY As Double
        Dim OriginZ As Double

        Dim ParseString As String

        'variables for checking if we have a proper orign
        Dim XStatus As Boolean
        Dim YStatus As Boolean
        Dim ZStatus As Boolean

        'split first time on blank lines
        strArray1 = InputLine.Split(New Char() {" "c})

        iScan.Points = New ArrayList

        ' Only field 7 is read for coordinates. Text after a further space is ignored.
        ParseString = strArray1(7)
        strArray = ParseString.Split(charSeparators)

        'these can contain bad data so we need to trap errors
        'doesnt really matter if these are in error or not so we ignore success
        iScan.IsParsed = False
        ' Field 4 must be at least 8 characters long: the first 8 are the date and the rest the
        ' time.
        iScan.DateString = strArray1(4).Substring(0, 8)
        iScan.TimeString = strArray1(4).Substring(8)

        'these can contain bad data so we need to trap errors
        'doesnt really matter if these are in error or not so we ignore success
        Try
            iScan.KP = Double.Parse(strArray1(0), Culture)
        Catch ex As ArgumentNullException
            iScan.KP = 0
        Catch ex As FormatException
            iScan.KP = 0
        Catch ex As OverflowException
            iScan.KP = 0
        Catch ex As Exception
            iScan.KP = 0
        End Try

        'if the origin contains errors then we may be able to get other good data in the next part of the line
        'but we cannot plot the data for this bad line so set a logical in case we need later on
        Try
            OriginX = Double.Parse(strArray1(1), Culture)
            XStatus = True
        Catch ex As ArgumentNullException
            OriginX = 0
            XStatus = False
        Catch ex As FormatException
            OriginX = 0
            XStatus = False
        Catch ex As OverflowException
            OriginX = 0
            XStatus = False
        Catch ex As Exception
            OriginX = 0
            XStatus = False
        End Try

        Try
            OriginY = Double.Parse(strArray1(2), Culture)
            YStatus = True
        Catch ex As ArgumentNullException
            OriginY = 0
            YStatus = False
        Catch ex As FormatException
            OriginY = 0
            YStatus = False
        Catch ex As OverflowException
            OriginY = 0
            YStatus = False
        Catch ex As Exception
            OriginY = 0
            YStatus = False
        End Try

        ' Z is stored as read here, unlike the BRANELOR layout, which negates it.
        Try
            OriginZ = Double.Parse(strArray1(3), Culture)
            ZStatus = True
        Catch ex As ArgumentNullException
            OriginZ = 0
            ZStatus = False
        Catch ex As FormatException
            OriginZ = 0
            ZStatus = False
        Catch ex As OverflowException
            OriginZ = 0
            ZStatus = False
        Catch ex As Exception
            OriginZ = 0
            ZStatus = False
        End Try

        'natural datum
        iScan.Origin = New Point3D(OriginX, OriginY, OriginZ)
        'end paranoid

        'values of the "active heading" 
        Try
            iScan.Heading = Double.Parse(strArray1(5), Culture)
        Catch ex As ArgumentNullException
            iScan.Heading = 0
        Catch ex As FormatException
            iScan.Heading = 0
        Catch ex As OverflowException
            iScan.Heading = 0
        Catch ex As Exception
            iScan.Heading = 0
        End Try

        'required to save this in case we have subsequent # of points errors
        'We DO NOT use the # of points in the header to create the arrays - we base that on the number of points in the lines
        'individual points can contain NaN
        Try
            iScan.NoPoints = Integer.Parse(strArray1(6), Culture)
        Catch ex As ArgumentNullException
            iScan.NoPoints = 0
        Catch ex As FormatException
            iScan.NoPoints = 0
        Catch ex As OverflowException
            iScan.NoPoints = 0
        End Try

        'now parse in all the points even if the number of points contains bogus data
        If XStatus And YStatus And ZStatus Then
            ' Split always returns at least one element, and the division rounds half to even. One
            ' field gives 0.5 → 0, so an empty list goes to the placeholder branch. "1,2,3,4"
            ' gives 2.
            iScan.NoPoints = strArray.Count / 2

            If iScan.NoPoints > 0 Then
                'parse in all the points
                For indexY = 0 To strArray.Count - 2 Step 2
                    'the data can contain various different issues so each point is checked for NaN
                    'and generally trap any other error om the data
                    Try
                        PointX = Double.Parse(strArray(indexY), Culture)
                    Catch ex As ArgumentNullException
                        PointX = Double.NaN
                    Catch ex As FormatException
                        PointX = Double.NaN
                    Catch ex As OverflowException
                        PointX = Double.NaN
                    Catch ex As Exception
                        PointX = Double.NaN
                    End Try

                    Try
                        PointY = Double.Parse(strArray(indexY + 1), Culture)
                    Catch ex As ArgumentNullException
                        PointY = Double.NaN
                    Catch ex As FormatException
                        PointY = Double.NaN
                    Catch ex As OverflowException
                        PointY = Double.NaN
                    Catch ex As Exception
                        PointY = Double.NaN
                    End Try

                    If Double.IsNaN(PointX) Or Double.IsNaN(PointY) Then
                        'ignore
                    Else
                        iScan.Points.Add(New Point2D(PointX, PointY))
                    End If
                Next indexY

                'update actual number of points in the object - may not be equal to the number stated in the line
                iScan.NoPoints = iScan.Points.Count
            Else
                ' The list is new for this call, so no Clear is needed before adding the
                ' placeholder.
                iScan.Points.Add(New Point2D(0, 0))
                iScan.NoPoints = 0
            End If

            'mark as good
            iScan.IsParsed = True
        Else
            'bad line so add a dummy point to the object so as not to crash
            'we are marking this as bad though so the Points array will NOT be used
            iScan.Points.Add(New Point2D(0, 0))
            iScan.NoPoints = 0
        End If

        ParseLorvator = iScan

    End Function

#End Region

End Module
