' Stand-in for the maker's library TORTERIO.TORTERIOGeometrics: the point, rectangle and
' 2D transform that the drawing engine uses.
Imports System.Drawing

Namespace TORTERIO.TORTERIOGeometrics

    ''' <summary>
    ''' A point in CAD units with a height and a rotation. Graph objects inherit it, so X, Y, Z and
    ''' Rotation are Overridable.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOPoint

        Private pX As Double
        Private pY As Double
        Private pZ As Double
        Private pRotation As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.New(x, y, 0, 0)
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.New(x, y, z, 0)
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal rotation As Double)
            pX = x
            pY = y
            pZ = z
            pRotation = rotation
        End Sub

        Public Overridable Property X() As Double
            Get
                Return pX
            End Get
            Set(ByVal value As Double)
                pX = value
            End Set
        End Property

        Public Overridable Property Y() As Double
            Get
                Return pY
            End Get
            Set(ByVal value As Double)
                pY = value
            End Set
        End Property

        Public Overridable Property Z() As Double
            Get
                Return pZ
            End Get
            Set(ByVal value As Double)
                pZ = value
            End Set
        End Property

        Public Overridable Property Rotation() As Double
            Get
                Return pRotation
            End Get
            Set(ByVal value As Double)
                pRotation = value
            End Set
        End Property

        Public Shared Function FromPointF(ByVal p As PointF) As TORTERIOPoint
            Return New TORTERIOPoint(p.X, p.Y)
        End Function

        Public Function ToPointF() As PointF
            Return New PointF(CSng(X), CSng(Y))
        End Function

        ''' <summary>
        ''' Equal by value: X, Y, Z and Rotation. Two Nothing points are equal, Nothing and a point
        ''' are not.
        ''' </summary>
        Public Shared Operator =(ByVal a As TORTERIOPoint, ByVal b As TORTERIOPoint) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z AndAlso a.Rotation = b.Rotation
        End Operator

        Public Shared Operator <>(ByVal a As TORTERIOPoint, ByVal b As TORTERIOPoint) As Boolean
            Return Not a = b
        End Operator

    End Class

    ''' <summary>
    ''' A rectangle from two corners, kept as given. Top is the larger Y and Bottom the smaller, as
    ''' in CAD units.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIORectangle

        Private pX1 As Double
        Private pY1 As Double
        Private pX2 As Double
        Private pY2 As Double

        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            pX1 = x1
            pY1 = y1
            pX2 = x2
            pY2 = y2
        End Sub

        Public ReadOnly Property Left() As Double
            Get
                Return System.Math.Min(pX1, pX2)
            End Get
        End Property

        Public ReadOnly Property Right() As Double
            Get
                Return System.Math.Max(pX1, pX2)
            End Get
        End Property

        Public ReadOnly Property Top() As Double
            Get
                Return System.Math.Max(pY1, pY2)
            End Get
        End Property

        Public ReadOnly Property Bottom() As Double
            Get
                Return System.Math.Min(pY1, pY2)
            End Get
        End Property

        ''' <summary>
        ''' The four corners in turn: first corner, (x2, y1), second corner, (x1, y2).
        ''' </summary>
        Public Function ToPointArray() As TORTERIOPoint()
            Return New TORTERIOPoint() {New TORTERIOPoint(pX1, pY1), New TORTERIOPoint(pX2, pY1), _
                                        New TORTERIOPoint(pX2, pY2), New TORTERIOPoint(pX1, pY2)}
        End Function

    End Class

    ''' <summary>
    ''' A 2D transform: a point is scaled, then turned by the rotation (degrees, counter-clockwise),
    ''' then shifted by the offset.
    ''' </summary>
    Public Class Matrix3

        Private pOffsetX As Double
        Private pOffsetY As Double
        Private pScaleX As Double
        Private pScaleY As Double
        Private pRotation As Double

        Public Sub New(ByVal offsetX As Double, ByVal offsetY As Double, ByVal scaleX As Double, ByVal scaleY As Double, ByVal rotation As Double)
            pOffsetX = offsetX
            pOffsetY = offsetY
            pScaleX = scaleX
            pScaleY = scaleY
            pRotation = rotation
        End Sub

        Public ReadOnly Property OffsetX() As Double
            Get
                Return pOffsetX
            End Get
        End Property

        Public ReadOnly Property OffsetY() As Double
            Get
                Return pOffsetY
            End Get
        End Property

        Public ReadOnly Property ScaleX() As Double
            Get
                Return pScaleX
            End Get
        End Property

        Public ReadOnly Property ScaleY() As Double
            Get
                Return pScaleY
            End Get
        End Property

        ''' <summary>Rotation in degrees.</summary>
        Public ReadOnly Property RotateAngle() As Double
            Get
                Return pRotation
            End Get
        End Property

        Public ReadOnly Property IsIdentity() As Boolean
            Get
                Return pOffsetX = 0 AndAlso pOffsetY = 0 AndAlso pScaleX = 1 AndAlso pScaleY = 1 AndAlso pRotation Mod 360 = 0
            End Get
        End Property

        ''' <summary>
        ''' Z and Rotation of the point are kept. Example: (1, 0) with scale 2, rotation 90 and
        ''' offset (10, 0) gives (10, 2).
        ''' </summary>
        Public Function ConvertPoint(ByVal p As TORTERIOPoint) As TORTERIOPoint
            Dim tRad As Double = pRotation * System.Math.PI / 180
            Dim tX As Double = p.X * pScaleX
            Dim tY As Double = p.Y * pScaleY
            Return New TORTERIOPoint(tX * System.Math.Cos(tRad) - tY * System.Math.Sin(tRad) + pOffsetX, _
                                     tX * System.Math.Sin(tRad) + tY * System.Math.Cos(tRad) + pOffsetY, _
                                     p.Z, p.Rotation)
        End Function

        Public Function ConvertPoints(ByVal p As TORTERIOPoint()) As TORTERIOPoint()
            Dim tPoints(p.Length - 1) As TORTERIOPoint
            For i As Integer = 0 To p.Length - 1
                tPoints(i) = ConvertPoint(p(i))
            Next
            Return tPoints
        End Function

    End Class

End Namespace
