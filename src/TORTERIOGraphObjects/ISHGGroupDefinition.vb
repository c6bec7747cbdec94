Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A block: geometry and texts in the block's own coordinates, drawn by every group instance
    ''' of it through the instance's matrix.
    ''' </summary>
    <Serializable()>
    Public Class ISHGGroupDefinition
        Inherits ISHGBase

        ''' <summary>Z of both extent corners when the block has no geometry.</summary>
        Private Const ExtentErrorMark As Double = 10

        Private pGeometryDefinitions As New ArrayList
        Private pTextElementDefinitions As New List(Of ISHGSingleText)

        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "GROUP_DEF")
        End Sub

        ''' <summary>The graph objects of the block.</summary>
        Public ReadOnly Property GeometryDefinitions() As ArrayList
            Get
                Return pGeometryDefinitions
            End Get
        End Property

        Public ReadOnly Property TextElementDefinitions() As List(Of ISHGSingleText)
            Get
                Return pTextElementDefinitions
            End Get
        End Property

        ''' <summary>
        ''' The lower left and upper right corner around the bounds of the geometry. Without
        ''' geometry both corners are (0, 0) with Z = 10, which marks the block as faulty.
        ''' </summary>
        Public ReadOnly Property Extents() As TORTERIOPoint()
            Get
                If pGeometryDefinitions.Count = 0 Then
                    Return New TORTERIOPoint() {New TORTERIOPoint(0, 0, ExtentErrorMark), New TORTERIOPoint(0, 0, ExtentErrorMark)}
                End If
                Dim tBounds As List(Of RectangleF) = pGeometryDefinitions.Cast(Of ISHGBase)().Select(Function(g) g.GetBounds()).ToList()
                Return New TORTERIOPoint() {New TORTERIOPoint(tBounds.Min(Function(b) b.Left), tBounds.Min(Function(b) b.Top)), _
                                            New TORTERIOPoint(tBounds.Max(Function(b) b.Right), tBounds.Max(Function(b) b.Bottom))}
            End Get
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.GroupDefinition
            End Get
        End Property

        ''' <summary>The geometry as it is, in the block's own coordinates.</summary>
        Public Overrides Sub Draw(ByVal g As Graphics)
            For Each tGeom As ISHGBase In pGeometryDefinitions
                tGeom.Document = Document
                tGeom.Matrix = Nothing
                tGeom.Draw(g)
            Next
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Dim tExtents() As TORTERIOPoint = Extents
            Return RectangleF.FromLTRB(CSng(tExtents(0).X), CSng(tExtents(0).Y), CSng(tExtents(1).X), CSng(tExtents(1).Y))
        End Function

        ''' <summary>Hit inside the extents.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim tP As TORTERIOPoint = Document.TransformPointCAD(Point)
            Return tP IsNot Nothing AndAlso GetBounds().Contains(CSng(tP.X), CSng(tP.Y))
        End Function

    End Class

End Namespace
