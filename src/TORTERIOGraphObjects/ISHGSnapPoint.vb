Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A point of an object that a click may snap to, with its distance to the cursor.
    ''' </summary>
    Public Class ISHGSnapPoint
        Inherits TORTERIOPoint

        Private pDistance As Double
        Private pDocument As ISHGDocument

        Public Sub New(ByVal point As TORTERIOPoint, ByVal distance As Double, ByVal mode As ISHGDocument.SnapModeEnum, ByVal document As ISHGDocument, ByVal owner As ISHGBase)
            MyBase.New(point.X, point.Y, point.Z)
            pDistance = distance
            pDocument = document
        End Sub

        ''' <summary>Distance to the cursor in CAD units.</summary>
        Public ReadOnly Property Distance() As Double
            Get
                Return pDistance
            End Get
        End Property

        ''' <summary>A small orange square around the point.</summary>
        Public Sub Draw(ByVal g As Graphics)
            Dim tP As PointF = pDocument.TransformPoint(Me)
            g.DrawRectangle(Pens.Orange, tP.X - 5, tP.Y - 5, 10, 10)
        End Sub

    End Class

End Namespace
