Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A rectangle of the screen that can be opened by a double click. While it is open, a drag
    ''' inside it moves it.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOView
        Inherits ISHGBase

        Private pScreenView As Rectangle
        <NonSerialized()> Private pOpened As Boolean
        ''' <summary>The CAD point where the drag in the open view was last seen.</summary>
        <NonSerialized()> Private pDragPoint As TORTERIOPoint

        ''' <summary>The view names itself "VIEW_" and the object counter.</summary>
        Public Sub New(ByVal screenView As Rectangle)
            MyBase.New("", "VIEW")
            pScreenView = screenView
        End Sub

        Public Property Opened() As Boolean
            Get
                Return pOpened
            End Get
            Set(ByVal value As Boolean)
                pOpened = value
                pDragPoint = Nothing
            End Set
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.View
            End Get
        End Property

        ''' <summary>A frame; an open view's frame is red and thicker.</summary>
        Public Overrides Sub Draw(ByVal g As Graphics)
            If pOpened Then
                Using tPen As New Pen(Color.Red, 3)
                    g.DrawRectangle(tPen, pScreenView)
                End Using
            Else
                g.DrawRectangle(Document.BrushManager.GetPenForElement(Me), pScreenView)
            End If
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Return ToCADBounds(pScreenView)
        End Function

        ''' <summary>Point is a screen point.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Return pScreenView.Contains(CInt(Point.X), CInt(Point.Y))
        End Function

        ''' <summary>p is the CAD point; a press in the open view starts a drag.</summary>
        Public Sub MouseDown(ByVal p As TORTERIOPoint, ByVal e As MouseEventArgs)
            If pOpened AndAlso e.Button = MouseButtons.Left Then pDragPoint = p
        End Sub

        ''' <summary>While the left button drags in the open view, the view follows the mouse.</summary>
        Public Sub MouseMove(ByVal p As TORTERIOPoint, ByVal e As MouseEventArgs)
            If Not pOpened OrElse e.Button <> MouseButtons.Left OrElse pDragPoint Is Nothing OrElse p Is Nothing Then Exit Sub
            Dim tFrom As PointF = Document.TransformPoint(pDragPoint)
            Dim tTo As PointF = Document.TransformPoint(p)
            pScreenView.Offset(CInt(tTo.X - tFrom.X), CInt(tTo.Y - tFrom.Y))
            pDragPoint = p
            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("View moved"))
        End Sub

    End Class

End Namespace
