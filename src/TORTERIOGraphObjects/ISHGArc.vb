Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A circular arc around X, Y from StartAngle through SweepAngle, both in degrees and
    ''' counter-clockwise from the X axis.
    ''' </summary>
    <Serializable()>
    Public Class ISHGArc
        Inherits ISHGCircle

        Private pStartAngle As Double
        Private pSweepAngle As Double

        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double, ByVal Radius As Double)
            MyBase.New(Name, "ARC", Center, Radius)
            pStartAngle = StartAngle
            pSweepAngle = SweepAngle
        End Sub

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Arc
            End Get
        End Property

        Public Overrides Sub Draw(ByVal g As Graphics)
            Using tPath As Drawing2D.GraphicsPath = ToScreenEllipse(Me, Radius, Radius, pStartAngle, pSweepAngle)
                g.DrawPath(Document.BrushManager.GetPenForElement(Me), tPath)
            End Using
        End Sub

        ''' <summary>Hit within pKlickDist screen units of the arc.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim tP As TORTERIOPoint = Document.TransformPointCAD(Point)
            If tP Is Nothing OrElse System.Math.Abs(Math.Math.GetDist2d(Me, tP) - Radius) > KlickDistCAD() Then Return False
            ' The angle past the start, counted in the direction of the sweep, must not exceed it.
            Dim tAngle As Double = Math.Math.RadToDegree(Math.Math.AngleFromXAxis(Me, tP)) - pStartAngle
            If pSweepAngle < 0 Then tAngle = -tAngle
            tAngle = ((tAngle Mod 360) + 360) Mod 360
            Return tAngle <= System.Math.Abs(pSweepAngle)
        End Function

    End Class

End Namespace
