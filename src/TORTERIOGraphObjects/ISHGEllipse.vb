Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' An ellipse around X, Y, as wide and high as the rectangle between its two corners.
    ''' </summary>
    <Serializable()>
    Public Class ISHGEllipse
        Inherits ISHGBase

        ''' <summary>Half the width and half the height in CAD units.</summary>
        Private pRadiusX As Double
        Private pRadiusY As Double

        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal TopLeft As TORTERIOPoint, ByVal BottomRight As TORTERIOPoint)
            MyBase.New(Name, "ELLIPSE")
            ' The centre is taken as given; the two corners only set the size, so it need not be
            ' their midpoint.
            SetPoint(Center)
            ' Abs makes corner order irrelevant: TopLeft (0, 10) and BottomRight (8, 4) give radii
            ' 4 and 3.
            pRadiusX = System.Math.Abs(BottomRight.X - TopLeft.X) / 2
            pRadiusY = System.Math.Abs(TopLeft.Y - BottomRight.Y) / 2
        End Sub

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Ellipse
            End Get
        End Property

        Public Overrides Sub Draw(ByVal g As Graphics)
            Using tPath As Drawing2D.GraphicsPath = ToScreenEllipse(Me, pRadiusX, pRadiusY)
                g.DrawPath(Document.BrushManager.GetPenForElement(Me), tPath)
            End Using
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Return New RectangleF(CSng(X - pRadiusX), CSng(Y - pRadiusY), CSng(2 * pRadiusX), CSng(2 * pRadiusY))
        End Function

        ''' <summary>Hit inside the ellipse.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim tP As TORTERIOPoint = Document.TransformPointCAD(Point)
            ' A zero radius would divide by zero below, so a flat ellipse is never hit.
            If tP Is Nothing OrElse pRadiusX = 0 OrElse pRadiusY = 0 Then Return False
            ' Normalised ellipse test without click tolerance: centre (0, 0), radii 4 and 3, point
            ' (2, 2) gives 0.25 + 0.44 = 0.69, a hit.
            Return ((tP.X - X) / pRadiusX) ^ 2 + ((tP.Y - Y) / pRadiusY) ^ 2 <= 1
        End Function

    End Class

End Namespace
