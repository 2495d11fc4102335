' Replaces the maker's JakMathLib math library, which is not to be had: only the members that
' BelteVia and ValsaNo call, written from their callers.

''' <summary>
''' A point in the plane; X is east and Y north.
''' </summary>
Public Structure Point2D
    Public X As Double
    Public Y As Double

    Public Sub New(X As Double, Y As Double)
        Me.X = X
        Me.Y = Y
    End Sub
End Structure

''' <summary>
''' A point in space; New with no arguments is 0, 0, 0.
''' </summary>
Public Structure Point3D
    Public X As Double
    Public Y As Double
    Public Z As Double

    Public Sub New(X As Double, Y As Double, Z As Double)
        Me.X = X
        Me.Y = Y
        Me.Z = Z
    End Sub
End Structure

Public Module Geometry
    ''' <summary>
    ''' Degrees to radians: 180 gives Math.PI.
    ''' </summary>
    Public Function DegRad(Degrees As Double) As Double
        Return Degrees * Math.PI / 180.0#
    End Function

    ''' <summary>
    ''' A bearing in radians, clockwise from north, to a mathematical angle in radians,
    ''' anticlockwise from east: a bearing of 90 degrees (east) gives 0.
    ''' </summary>
    Public Function BearingToAngle(Bearing As Double) As Double
        Return Math.PI / 2.0# - Bearing
    End Function

    ''' <summary>
    ''' The point Range away from Origin along Angle (anticlockwise from east), keeping Origin.Z.
    ''' </summary>
    Public Function RangeBearing(Origin As Point3D, Range As Double, Angle As Double) As Point3D
        Return New Point3D(Origin.X + Range * Math.Cos(Angle), Origin.Y + Range * Math.Sin(Angle), Origin.Z)
    End Function
End Module
