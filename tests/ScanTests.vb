Imports ValsaNo
Imports Xunit

''' <summary>
''' ValsaNo's Scan: both parses, and the absolute positions it gives from a parsed line.
''' </summary>
Public Class ScanTests
    ' Heading 90, Z 12.5, and an unreadable pair between two good ones.
    Private Const BranelorLine As String = "02/01/2024,10:20:30,1500,1000,2000,12.5,90,3,1,0.5,x,1,2,1.5"

    ''' <summary>
    ''' Each test that starts here gets a new Scan with BranelorLine already accepted.
    ''' </summary>
    Private Function ParsedScan() As Scan
        Dim CurrentScan As New Scan
        Assert.True(CurrentScan.ParseBranelor(BranelorLine, "dd/MM/yyyy", "HH:mm:ss"))
        Return CurrentScan
    End Function

    <Fact>
    Public Sub ParseBranelorKeepsTimeNegatesZAndDropsBadPair()
        ' Of the three pairs, "x,1" is dropped, so "2,1.5" becomes Points(1), with X 2.
        Dim CurrentScan As Scan = ParsedScan()
        Assert.Equal(New DateTime(2024, 1, 2, 10, 20, 30), CurrentScan.Time)
        Assert.Equal(-12.5, CurrentScan.OriginPoint.Z)
        Assert.Equal(2, CurrentScan.Points.Count)
        Assert.Equal(2.0, CurrentScan.Points(1).X)
    End Sub

    <Fact>
    Public Sub ParseBranelorWithTooFewFieldsLeavesStateAsItWas()
        Dim CurrentScan As Scan = ParsedScan()
        ' This line has eight fields and no full pair; the asserts show that a failed parse keeps
        ' the earlier time, flag and origin.
        Assert.False(CurrentScan.ParseBranelor("03/01/2024,11:00:00,1,2,3,4,0,1", "dd/MM/yyyy", "HH:mm:ss"))
        Assert.Equal(New DateTime(2024, 1, 2, 10, 20, 30), CurrentScan.Time)
        Assert.True(CurrentScan.IsParsed)
        Assert.Equal(1000.0, CurrentScan.OriginPoint.X)
    End Sub

    <Fact>
    Public Sub ParseSnamReadsSpaceSeparatedLayout()
        Dim CurrentScan As New Scan
        ' Fields are KP, X, Y, Z, a yyyyMMddHHmmss stamp, heading, count and comma-joined pairs.
        Assert.True(CurrentScan.ParseSnam("1500 1000 2000 12.5 20240102102030 90 2 1,0.5,2,1.5"))
        Assert.Equal(New DateTime(2024, 1, 2, 10, 20, 30), CurrentScan.Time)
        Assert.Equal(1.5, CurrentScan.KilometricPost)
        Assert.Equal(12.5, CurrentScan.OriginPoint.Z)
        Assert.Equal(90.0, CurrentScan.Heading)
        Assert.Equal(2, CurrentScan.Points.Count)
    End Sub

    <Fact>
    Public Sub PipeAndAdjacentPointsLieAcrossHeading()
        Dim CurrentScan As Scan = ParsedScan()
        CurrentScan.CenterPipeRelative = New JakMathLib.Point2D(0.5, 1)
        CurrentScan.PipeDiameter = 0.6
        CurrentScan.AdjacentLeftRelative = 1.2
        CurrentScan.AdjacentRightRelative = 1.4
        ' Heading 90 puts Point.X to the south; Z is the origin's -12.5 less the vertical value.
        Assert.Equal(1000.0, CurrentScan.CenterPipeAbsolute.X, 9)
        Assert.Equal(1999.5, CurrentScan.CenterPipeAbsolute.Y, 9)
        Assert.Equal(-13.5, CurrentScan.CenterPipeAbsolute.Z, 9)
        ' Adjacent Y values lie 0.3, half of PipeDiameter, either side of 2000, and each Z is
        ' -12.5 less 1.2 or 1.4.
        Assert.Equal(2000.3, CurrentScan.AdjacentLeftAbsolute.Y, 9)
        Assert.Equal(-13.7, CurrentScan.AdjacentLeftAbsolute.Z, 9)
        Assert.Equal(1999.7, CurrentScan.AdjacentRightAbsolute.Y, 9)
        Assert.Equal(-13.9, CurrentScan.AdjacentRightAbsolute.Z, 9)
    End Sub

End Class
