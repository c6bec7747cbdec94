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

        Public Property StartAngle() As Double
            Get
                Return pStartAngle
            End Get
            Set(ByVal value As Double)
                pStartAngle = value
                SetAEInfo()
            End Set
        End Property

        Public Property SweepAngle() As Double
            Get
                Return pSweepAngle
            End Get
            Set(ByVal value As Double)
                pSweepAngle = value
                SetAEInfo()
            End Set
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Arc
            End Get
        End Property

        ''' <summary>
        ''' Screen Y points down, so the angles change sign. Inside a block the block's rotation is
        ''' added to the start.
        ''' </summary>
        Public Overrides Sub Draw(ByVal g As Graphics)
            Dim tStart As Double = pStartAngle + If(Matrix Is Nothing, 0, Matrix.RotateAngle)
            g.DrawArc(Document.BrushManager.GetPenForElement(Me), ScreenRect(), -CSng(tStart), -CSng(pSweepAngle))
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
