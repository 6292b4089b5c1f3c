Imports System.Math
Imports Teigha.Geometry

' The public geometry calls.
Public Class GeometryTests
    Private Shared Sub Near(expected As Point3d, actual As Point3d)
        ' The check is within 1e-6 using the full 3D distance, though the failure message shows
        ' only X and Y.
        Assert.True(expected.DistanceTo(actual) < 0.000001, $"expected ({expected.X},{expected.Y}), got ({actual.X},{actual.Y})")
    End Sub

    <Fact>
    Sub PlaneGeometry()
        Dim o As New Point3d(0, 0, 0)
        Assert.Equal(PI / 2, CadBlockTools.GetAngle(o, New Point3d(0, 5, 0)))
        Assert.Equal(1.5 * PI, CadBlockTools.GetAngle(o, New Point3d(0, -5, 0)), 12)
        Assert.Equal(PI, CadBlockTools.GetAngle(o, New Point3d(-5, 0, 0)))
        Assert.Equal(0.0, CadBlockTools.GetAngle(o, New Point3d(5, 0, 0)))
        ' The value -0.75π is Atan2(-1,-1). The test expects this negative value here while it
        ' expects straight down as 1.5π.
        Assert.Equal(-0.75 * PI, CadBlockTools.GetAngle(o, New Point3d(-1, -1, 0)), 12)
        ' Z is left out: the planar distance to (3,4) is √(9+16) = 5, while the 3D distance would
        ' be √106.
        Assert.Equal(5.0, CadBlockTools.GetDistance(o, New Point3d(3, 4, 9)))
        Near(New Point3d(0, 2, 0), CadBlockTools.GetPolar(o, PI / 2, 2))
        ' (2,1) sits one unit east of the base (1,1). A quarter turn anticlockwise puts it one
        ' unit north, at (1,2), and the Z of 1 comes from the base, not from the point.
        Near(New Point3d(1, 2, 1), CadBlockTools.RotateBase(New Point3d(1, 1, 1), New Point3d(2, 1, 0), PI / 2))
        ' The rotation is about the origin: (0,1) turned anticlockwise by π/2 lands at (-1,0).
        Near(New Point3d(-1, 0, 0), CadBlockTools.rotateGen(New Point3d(0, 1, 0), PI / 2))
        ' Ties go upward: 1.25 gives 1.3 and -1.25 gives -1.2, so rounding is neither away from
        ' zero nor to even.
        Assert.Equal(1.3, CadBlockTools.RoundOff(1.25, 1), 12)
        Assert.Equal(-1.2, CadBlockTools.RoundOff(-1.25, 1), 12)
    End Sub

    <Fact>
    Sub SegmentRelations()
        Dim p1 As New Point3d(0, 0, 0), p2 As New Point3d(2, 2, 0), p3 As New Point3d(4, 4, 0), p4 As New Point3d(6, 6, 0)
        Dim a As Point3d, b As Point3d, m As Point3d
        ' The arguments are shuffled, yet the farthest pair comes back as p1 then p4, 6√2 apart.
        Assert.True(CadBlockTools.MaxDist4p(p3, p1, p4, p2, a, b))
        Near(p1, a)
        Near(p4, b)
        ' Two coincident points have no span, so the result is False.
        Assert.False(CadBlockTools.MaxDistPts(New Point3dCollection() From {p1, p1}, a, b))
        ' m is the middle of the span from p1 to p4: ((0+6)/2, (0+6)/2) = (3,3).
        Assert.True(CadBlockTools.MidLinePoint4p(p1, p2, p3, p4, a, m, b))
        Near(p1, a)
        Near(New Point3d(3, 3, 0), m)
        Near(p4, b)
        Assert.True(CadBlockTools.IsPointOnLine(New Point3d(1, 1, 0), p1, p2))
        ' (4,4) lies on the infinite line through p1 and p2 but past p2, so it is off the segment.
        Assert.False(CadBlockTools.IsPointOnLine(p3, p1, p2))
        Assert.True(CadBlockTools.IsParallelLine(p1, p2, New Point3d(0, 1, 0), New Point3d(3, 4, 0)))
        Assert.False(CadBlockTools.IsParallelLine(p1, p2, p1, New Point3d(1, 0, 0)))
        Assert.True(CadBlockTools.IsColinearLine(p1, p2, p3, p4))
        ' These lines are parallel and one unit apart, so they are not collinear.
        Assert.False(CadBlockTools.IsColinearLine(p1, p2, New Point3d(0, 1, 0), New Point3d(3, 4, 0)))
        ' Collinear and touching or overlapping, not apart.
        Assert.True(CadBlockTools.IsLineOnLine(p1, p2, p2, p3))
        Assert.True(CadBlockTools.IsLineOnLine(p1, p3, p2, p4))
        Assert.False(CadBlockTools.IsLineOnLine(p1, p2, p3, p4))
    End Sub

    <Fact>
    Sub CrossingPolygonAroundASegment()
        ' The box reaches 1 beyond each end and 1 to each side. The first corner is the start
        ' pushed back along the segment and out to its left, giving (-1,1), and the fifth point
        ' repeats it to close the ring.
        Dim pts As Point3dCollection = CadBlockTools.LineCP(New Point3d(0, 0, 0), New Point3d(10, 0, 0), 1)
        Dim expected = {New Point3d(-1, 1, 0), New Point3d(-1, -1, 0), New Point3d(11, -1, 0), New Point3d(11, 1, 0), New Point3d(-1, 1, 0)}
        Assert.Equal(5, pts.Count)
        For i As Integer = 0 To 4
            Near(expected(i), pts(i))
        Next
        Dim pts2 As Point2dCollection = CadBlockTools.LineCP(New Point2d(0, 0), New Point2d(0, 10), 1)
        ' For the upward segment, back is (0,-1) and left is (-1,0), so the first corner is
        ' (-1,-1).
        Assert.Equal(-1.0, pts2(0).X, 9)
        Assert.Equal(-1.0, pts2(0).Y, 9)
    End Sub

    <Fact>
    Sub BulgeToArcGivesCentreRadiusAndAngles()
        Dim c As Point2d, r As Double, st As Double, ed As Double
        ' A quarter arc, counter-clockwise from (0,0) to (2,0): centre above the chord.
        CadBlockTools.BulgeToArc(New Point2d(0, 0), New Point2d(2, 0), Tan(PI / 8), c, r, st, ed)
        Assert.Equal(1.0, c.X, 9)
        Assert.Equal(1.0, c.Y, 9)
        Assert.Equal(Sqrt(2), r, 9)
        ' Start and end are the directions from the centre to (0,0) and to (2,0): -135° and -45°.
        Assert.Equal(-0.75 * PI, st, 9)
        Assert.Equal(-0.25 * PI, ed, 9)
        ' A negative bulge runs clockwise: the arc goes from the end point to the start point.
        CadBlockTools.BulgeToArc(New Point2d(0, 0), New Point2d(2, 0), -1, c, r, st, ed)
        Assert.Equal(1.0, c.X, 9)
        Assert.Equal(0.0, c.Y, 9)
        Assert.Equal(1.0, r, 9)
        Assert.Equal(0.0, st, 9)
        Assert.Equal(PI, ed, 9)
    End Sub
End Class
