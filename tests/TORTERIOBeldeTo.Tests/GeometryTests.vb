' Tests the geometry helpers: the Math module's measures, intersection and rotation routines, its
' line-on-area and polyline-against-area filters, and the quadrilateral intersection check. Each
' test builds its shapes on the spot, mostly with Square, so no state is shared between tests.
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.BeldeTo.Math.RectangleIntersectionTest

Public Class GeometryTests

    ''' <summary>
    ''' Corners in turn from (x, y), so Square(0, 0, 2) gives (0, 0), (2, 0), (2, 2), (0, 2), with
    ''' area 4.
    ''' </summary>
    Private Shared Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As TORTERIOPoint()
        Return New TORTERIOPoint() {New TORTERIOPoint(x, y), New TORTERIOPoint(x + size, y), New TORTERIOPoint(x + size, y + size), New TORTERIOPoint(x, y + size)}
    End Function

    <Fact>
    Public Sub MathModuleMeasuresAreasAndIntersections()
        ' A 3-4-5 triangle, so the distance is exactly 5.
        Assert.Equal(5, Math.GetDist2d(New TORTERIOPoint(0, 0), New TORTERIOPoint(3, 4)))
        Assert.Equal(4, Math.CalcArea(New ArrayList(Square(0, 0, 2))))
        ' PointInArea gives 1 for a point inside and 0 for one outside, as (3, 1) lies right of x
        ' = 2.
        Assert.Equal(1, Math.PointInArea(New TORTERIOPoint(1, 1), Square(0, 0, 2)))
        Assert.Equal(0, Math.PointInArea(New TORTERIOPoint(3, 1), Square(0, 0, 2)))
        ' The horizontal segment (0, 0)-(2, 0) and the vertical one at x = 1 cross at (1, 0).
        Dim tCross As TORTERIOPoint = Math.IntersectionVector(New TORTERIOPoint(0, 0), New TORTERIOPoint(2, 0), New TORTERIOPoint(1, -1), New TORTERIOPoint(1, 1))
        Assert.Equal(1, tCross.X, 6)
        ' The segment from (1, 1) leaves the square through its edge x = 2 at height 1.
        Assert.Equal(0, Math.IntersectionWithArea(New TORTERIOPoint() {New TORTERIOPoint(1, 1), New TORTERIOPoint(5, 1)}, Square(0, 0, 2)).Y - 1, 6)
        ' The squares share (1, 1)-(2, 2); the one at (5, 5) is apart.
        Assert.True(Math.AreaOverLapArea(Square(0, 0, 2), Square(1, 1, 2)))
        Assert.False(Math.AreaOverLapArea(Square(0, 0, 2), Square(5, 5, 2)))
        Assert.Equal(1, Math.PointInArea(Math.GetAnnPnt(Square(0, 0, 2), False), Square(0, 0, 2)))
        ' Turning (1, 0) a quarter turn about the origin gives (0, 1).
        Assert.Equal(1, Math.RotateVector(New TORTERIOPoint(0, 0), New TORTERIOPoint(1, 0), System.Math.PI / 2).Y, 6)
        Assert.Equal(4, Math.GetSegments(Square(0, 0, 2), True).Count)
        ' Index 1 of Extends carries the largest X, 2.
        Assert.Equal(2, Math.Extends(Square(0, 0, 2))(1).X)
        Assert.Equal(90, Math.RadToDegree(Math.AngleFromXAxis(New TORTERIOPoint(0, 0), New TORTERIOPoint(0, 1))), 6)
    End Sub

    <Fact>
    Public Sub LinesOnPolyGivesTwoPointSegments()
        Dim tArea As New ISHGPolyLine("A", Square(0, 0, 2), True)
        Dim tLine As New ISHGPolyLine("L", New TORTERIOPoint() {New TORTERIOPoint(0, 0), New TORTERIOPoint(2, 0)}, False)
        Dim tOn As List(Of ISHGPolyLine) = Math.LinesOnPoly(tArea, New List(Of ISHGPolyLine) From {tLine})
        Assert.Single(tOn)
        Assert.Equal(2, tOn(0).Points.Length)
        ' The last edge, taken from the last vertex back to the one before it, lies on the area too.
        Dim tLastEdge As New ISHGPolyLine("E", New TORTERIOPoint() {New TORTERIOPoint(0, 2), New TORTERIOPoint(2, 2)}, False)
        Assert.Single(Math.LinesOnPoly(tArea, New List(Of ISHGPolyLine) From {tLastEdge}))
        Assert.Equal(New List(Of ISHGPolyLine) From {tLine}, Math.PolysIntPoly(tArea, New List(Of ISHGPolyLine) From {tLine}))
    End Sub

    <Fact>
    Public Sub QuadrilateralsIntersectUnlessAnAxisSeparatesThem()
        Dim tA As New Quadrilateral(New PointF(0, 0), New PointF(10, 0), New PointF(10, 10), New PointF(0, 10))
        Dim tTurned As New Quadrilateral(New PointF(12, 5), New PointF(17, 0), New PointF(22, 5), New PointF(17, 10))
        ' Sharing the edge x = 10 counts as intersecting.
        Dim tTouching As New Quadrilateral(New PointF(10, 0), New PointF(20, 0), New PointF(20, 10), New PointF(10, 10))
        Assert.False(IntersectionTest.CheckRectRectIntersection(tA, tTurned))
        Assert.True(IntersectionTest.CheckRectRectIntersection(tA, tTouching))
        ' The boxes overlap in (8, 8)-(10, 10), but the diamond's edge x + y = 21 passes beyond the
        ' corner (10, 10), so the diagonal axis separates them.
        Dim tDiamond As New Quadrilateral(New PointF(8, 13), New PointF(13, 8), New PointF(18, 13), New PointF(13, 18))
        Assert.False(IntersectionTest.CheckRectRectIntersection(tA, tDiamond))
    End Sub

End Class
