Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A handle of a selected object in CAD units. Clicked once it follows the cursor and moves
    ''' its object through IGripPointMove; clicked again the move ends.
    ''' </summary>
    Public Class ISHGGripPoint
        Inherits TORTERIOPoint

        Public Enum GripPointShapeStyle
            Square
            Round
            Triangle
        End Enum

        ''' <summary>Half the side of a drawn grip, in screen units.</summary>
        Private Const GripSize As Single = 4

        Private pDocument As ISHGDocument
        Private pBaseObject As ISHGBase
        Private pIndex As Integer
        Private pIsReadonly As Boolean
        Private pFixedScreen As Boolean
        Private pMoveBasePoint As TORTERIOPoint
        Private pShapeStyle As GripPointShapeStyle
        Private pTag As Object

        ''' <summary>
        ''' index tells the owner which of its grips this is, e.g. the vertex of a polyline.
        ''' </summary>
        Public Sub New(ByVal point As TORTERIOPoint, ByVal document As ISHGDocument, Optional ByVal index As Integer = 0, Optional ByVal baseObject As ISHGBase = Nothing, Optional ByVal isReadonly As Boolean = False)
            MyBase.New(point.X, point.Y, point.Z)
            pDocument = document
            pIndex = index
            pBaseObject = baseObject
            pIsReadonly = isReadonly
        End Sub

        Public ReadOnly Property BaseObject() As ISHGBase
            Get
                Return pBaseObject
            End Get
        End Property

        Public ReadOnly Property Index() As Integer
            Get
                Return pIndex
            End Get
        End Property

        ''' <summary>A fixed-screen grip holds screen units in X and Y.</summary>
        Public Property FixedScreen() As Boolean
            Get
                Return pFixedScreen
            End Get
            Set(ByVal value As Boolean)
                pFixedScreen = value
            End Set
        End Property

        ''' <summary>Where the grip stood when the drag started; Abort puts it back there.</summary>
        Public Property MoveBasePoint() As TORTERIOPoint
            Get
                Return pMoveBasePoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                pMoveBasePoint = value
            End Set
        End Property

        Public Property ShapeStyle() As GripPointShapeStyle
            Get
                Return pShapeStyle
            End Get
            Set(ByVal value As GripPointShapeStyle)
                pShapeStyle = value
            End Set
        End Property

        ''' <summary>The attribute an attribute grip belongs to, else Nothing.</summary>
        Public Property Tag() As Object
            Get
                Return pTag
            End Get
            Set(ByVal value As Object)
                pTag = value
            End Set
        End Property

        Private Function ScreenPoint() As PointF
            Return If(pFixedScreen, ToPointF(), pDocument.TransformPoint(Me))
        End Function

        ''' <summary>Read-only grips are grey, the others blue.</summary>
        Public Sub Draw(ByVal g As Graphics)
            Dim tP As PointF = ScreenPoint()
            Dim tBrush As Brush = If(pIsReadonly, Brushes.Gray, Brushes.Blue)
            Select Case pShapeStyle
                Case GripPointShapeStyle.Round
                    g.FillEllipse(tBrush, tP.X - GripSize, tP.Y - GripSize, 2 * GripSize, 2 * GripSize)
                Case GripPointShapeStyle.Triangle
                    g.FillPolygon(tBrush, New PointF() {New PointF(tP.X, tP.Y - GripSize), New PointF(tP.X + GripSize, tP.Y + GripSize), New PointF(tP.X - GripSize, tP.Y + GripSize)})
                Case Else
                    g.FillRectangle(tBrush, tP.X - GripSize, tP.Y - GripSize, 2 * GripSize, 2 * GripSize)
            End Select
        End Sub

        ''' <summary>
        ''' True when the CAD point p lies within ISHGDocument.pKlickDist screen units of the grip.
        ''' </summary>
        Public Function IsMouseNear(ByVal p As TORTERIOPoint) As Boolean
            Dim tGrip As PointF = ScreenPoint()
            Dim tMouse As PointF = pDocument.TransformPoint(p)
            Return System.Math.Abs(tGrip.X - tMouse.X) <= ISHGDocument.pKlickDist AndAlso System.Math.Abs(tGrip.Y - tMouse.Y) <= ISHGDocument.pKlickDist
        End Function

        ''' <summary>
        ''' The grip goes to p and its owner follows: through IGripPointMove where the owner has its
        ''' own rule, else its insertion point goes to p. A read-only grip stays where it is.
        ''' </summary>
        Public Sub Move(ByVal p As TORTERIOPoint)
            If pIsReadonly OrElse p Is Nothing Then Exit Sub
            X = p.X
            Y = p.Y
            If TypeOf pBaseObject Is IGripPointMove Then
                CType(pBaseObject, IGripPointMove).MoveGripPoint(Me, p)
            ElseIf pBaseObject IsNot Nothing Then
                pBaseObject.X = p.X
                pBaseObject.Y = p.Y
            End If
            pDocument.NotifySubscribers(Nothing, New RequestRedrawEventArgs("GripPointMove"))
        End Sub

        ''' <summary>Ends the drag; the owner ends its move.</summary>
        Public Sub MoveEnd()
            pMoveBasePoint = Nothing
            If pBaseObject IsNot Nothing Then pBaseObject.MoveEnd()
        End Sub

    End Class

End Namespace
