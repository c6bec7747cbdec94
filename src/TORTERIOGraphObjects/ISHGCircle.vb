Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A circle around X, Y, optionally filled.
    ''' </summary>
    <Serializable()>
    Public Class ISHGCircle
        Inherits ISHGBase

        ''' <summary>
        ''' Radius in the same units as X and Y, since GetBounds and PointInObject add and subtract
        ''' it from the centre directly.
        ''' </summary>
        Private pRadius As Double
        Private pFilled As Boolean

        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal Radius As Double)
            Me.New(Name, "CIRCLE", Center, Radius)
        End Sub

        ''' <summary>
        ''' Lets a subclass reuse the circle setup under its own type name; the public constructor
        ''' passes "CIRCLE".
        ''' </summary>
        Protected Sub New(ByVal Name As String, ByVal typeName As String, ByVal Center As TORTERIOPoint, ByVal Radius As Double)
            MyBase.New(Name, typeName)
            ' The insertion point X, Y is the centre that Draw, GetBounds and PointInObject all
            ' measure from.
            SetPoint(Center)
            pRadius = Radius
        End Sub

        Public Property Radius() As Double
            Get
                Return pRadius
            End Get
            Set(ByVal value As Double)
                pRadius = value
                SetAEInfo()
            End Set
        End Property

        Public Property Filled() As Boolean
            Get
                Return pFilled
            End Get
            Set(ByVal value As Boolean)
                pFilled = value
            End Set
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Circle
            End Get
        End Property

        Public Overrides Sub Draw(ByVal g As Graphics)
            Using tPath As Drawing2D.GraphicsPath = ToScreenEllipse(Me, pRadius, pRadius)
                ' The fill is painted before the outline so the outline stays on top of it.
                If pFilled Then g.FillPath(Document.BrushManager.GetBrushForElement(Me), tPath)
                g.DrawPath(Document.BrushManager.GetPenForElement(Me), tPath)
            End Using
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            ' Centre (10, 5) with radius 3 gives the square from (7, 2) with width and height 6.
            Return New RectangleF(CSng(X - pRadius), CSng(Y - pRadius), CSng(2 * pRadius), CSng(2 * pRadius))
        End Function

        ''' <summary>Hit inside the circle or within pKlickDist screen units of it.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim tP As TORTERIOPoint = Document.TransformPointCAD(Point)
            ' A hit is any CAD point whose distance from the centre is at most the radius plus the
            ' click tolerance, so with radius 5 and tolerance 0.5 a point 5.4 away still hits; an
            ' untransformable point gives False.
            Return tP IsNot Nothing AndAlso Math.Math.GetDist2d(Me, tP) <= pRadius + KlickDistCAD()
        End Function

    End Class

End Namespace
