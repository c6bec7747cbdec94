Namespace Math.RectangleIntersectionTest

    ''' <summary>
    ''' A convex quadrilateral, its corners given in turn around it.
    ''' </summary>
    Public Class Quadrilateral

        Public ReadOnly Property Corners As PointF()

        Public Sub New(ByVal p1 As PointF, ByVal p2 As PointF, ByVal p3 As PointF, ByVal p4 As PointF)
            Me.Corners = New PointF() {p1, p2, p3, p4}
        End Sub

    End Class

    Public Class IntersectionTest

        ''' <summary>
        ''' Separating axis test: two convex quadrilaterals are apart exactly when the corners of
        ''' both, projected onto the normal of some edge, give intervals that do not meet. Touching
        ''' counts as intersecting.
        ''' </summary>
        Public Shared Function CheckRectRectIntersection(ByVal q1 As Quadrilateral, ByVal q2 As Quadrilateral) As Boolean
            For Each tQuad As Quadrilateral In New Quadrilateral() {q1, q2}
                For i As Integer = 0 To 3
                    Dim tA As PointF = tQuad.Corners(i)
                    Dim tB As PointF = tQuad.Corners((i + 1) Mod 4)
                    Dim tNormal As New PointF(tB.Y - tA.Y, tA.X - tB.X)
                    Dim tMin1, tMax1, tMin2, tMax2 As Double
                    Project(q1, tNormal, tMin1, tMax1)
                    Project(q2, tNormal, tMin2, tMax2)
                    If tMax1 < tMin2 OrElse tMax2 < tMin1 Then Return False
                Next
            Next
            Return True
        End Function

        Private Shared Sub Project(ByVal quad As Quadrilateral, ByVal axis As PointF, ByRef min As Double, ByRef max As Double)
            min = Double.MaxValue
            max = Double.MinValue
            For Each tP As PointF In quad.Corners
                Dim tD As Double = CDbl(tP.X) * axis.X + CDbl(tP.Y) * axis.Y
                min = System.Math.Min(min, tD)
                max = System.Math.Max(max, tD)
            Next
        End Sub

    End Class

End Namespace
