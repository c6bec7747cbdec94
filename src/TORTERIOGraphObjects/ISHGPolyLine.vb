Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A line through several points, open or closed, optionally filled. It can be drawn point by
    ''' point with the mouse and can show its measurements.
    ''' </summary>
    <Serializable()>
    Public Class ISHGPolyLine
        Inherits ISHGBase
        Implements IGripPointMove

        ''' <summary>
        ''' One side of a polyline, from P1 to P2.
        ''' </summary>
        <Serializable()>
        Public Class TORTERIOSegment
            Public ReadOnly Property P1 As TORTERIOPoint
            Public ReadOnly Property P2 As TORTERIOPoint

            Public Sub New(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint)
                Me.P1 = p1
                Me.P2 = p2
            End Sub
        End Class

        ''' <summary>Screen height of the measuring texts.</summary>
        Private Const MeasureTextHeight As Double = 11
        ''' <summary>Keys of the measuring texts in MeasureObjects start with this.</summary>
        Private Const MeasureKey As String = "M_"

        Private pPoints() As TORTERIOPoint = New TORTERIOPoint() {}
        Private pClosed As Boolean
        Private pFilled As Boolean
        Private pM_Show As Boolean
        Private pM_SingleLengths As Boolean
        Private pM_PointLengths As Boolean
        Private pM_Angle As Boolean
        Private pM_Area As Boolean

        ''' <summary>
        ''' While drawn with the mouse, the cursor point is shown as the last point.
        ''' </summary>
        <NonSerialized()> Private pInDraw As Boolean
        <NonSerialized()> Private pCurrentPoint As TORTERIOPoint

        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "POLYLINE")
        End Sub

        Public Sub New(ByVal Name As String, ByVal Points() As TORTERIOPoint, ByVal Closed As Boolean)
            Me.New(Name)
            Me.Points = Points
            pClosed = Closed
        End Sub

        Protected Sub New(ByVal Name As String, ByVal typeName As String)
            MyBase.New(Name, typeName)
        End Sub

#Region "Properties"
        ''' <summary>
        ''' The vertices, kept as ISHGPoint. The first one is also the insertion point.
        ''' </summary>
        Public Property Points() As TORTERIOPoint()
            Get
                Return pPoints
            End Get
            Set(ByVal value As TORTERIOPoint())
                If value Is Nothing Then value = New TORTERIOPoint() {}
                pPoints = value.Select(Function(p) If(p Is Nothing OrElse TypeOf p Is ISHGPoint, p, New ISHGPoint(p))).ToArray()
                If pPoints.Length > 0 AndAlso pPoints(0) IsNot Nothing Then
                    X = pPoints(0).X
                    Y = pPoints(0).Y
                End If
                SetAEInfo()
            End Set
        End Property

        ''' <summary>The last point joins the first.</summary>
        Public Property Closed() As Boolean
            Get
                Return pClosed
            End Get
            Set(ByVal value As Boolean)
                pClosed = value
            End Set
        End Property

        ''' <summary>A closed polyline is filled.</summary>
        Public Property Filled() As Boolean
            Get
                Return pFilled
            End Get
            Set(ByVal value As Boolean)
                pFilled = value
            End Set
        End Property

        ''' <summary>Measurements are shown; the flags below say which.</summary>
        Public Property M_Show() As Boolean
            Get
                Return pM_Show
            End Get
            Set(ByVal value As Boolean)
                pM_Show = value
            End Set
        End Property

        ''' <summary>The length of each side.</summary>
        Public Property M_SingleLengths() As Boolean
            Get
                Return pM_SingleLengths
            End Get
            Set(ByVal value As Boolean)
                pM_SingleLengths = value
            End Set
        End Property

        ''' <summary>The length along the line from the first point to each vertex.</summary>
        Public Property M_PointLengths() As Boolean
            Get
                Return pM_PointLengths
            End Get
            Set(ByVal value As Boolean)
                pM_PointLengths = value
            End Set
        End Property

        ''' <summary>
        ''' The angle at the second point between the first two sides, or of the first side
        ''' against the X axis while there is only one.
        ''' </summary>
        Public Property M_Angle() As Boolean
            Get
                Return pM_Angle
            End Get
            Set(ByVal value As Boolean)
                pM_Angle = value
            End Set
        End Property

        ''' <summary>The enclosed area.</summary>
        Public Property M_Area() As Boolean
            Get
                Return pM_Area
            End Get
            Set(ByVal value As Boolean)
                pM_Area = value
            End Set
        End Property

        ''' <summary>A polyline still drawn with the mouse is not saved.</summary>
        Public Overrides ReadOnly Property CanSerialize() As Boolean
            Get
                Return Not pInDraw
            End Get
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.PolyLine
            End Get
        End Property
#End Region

#Region "Drawing with the mouse"
        ''' <summary>Starts a polyline at p; AddPoint adds the next points.</summary>
        Public Sub BeginDraw(ByVal p As TORTERIOPoint)
            pInDraw = True
            pCurrentPoint = Nothing
            Points = New TORTERIOPoint() {p}
        End Sub

        Public Sub AddPoint(ByVal p As TORTERIOPoint)
            Points = pPoints.Concat(New TORTERIOPoint() {p}).ToArray()
        End Sub

        ''' <summary>The cursor point, drawn as the next point until it is added.</summary>
        Public Sub SetCurrentPoint(ByVal p As TORTERIOPoint)
            pCurrentPoint = p
            If pDocument IsNot Nothing Then pDocument.NotifySubscribers(Nothing, New RequestRedrawEventArgs("PolyLine SetCurrentPoint"))
        End Sub

        Public Sub EndDraw()
            pInDraw = False
            pCurrentPoint = Nothing
        End Sub

        ''' <summary>The points as drawn: the vertices and, while drawing, the cursor point.</summary>
        Private Function DrawnPoints() As TORTERIOPoint()
            If pInDraw AndAlso pCurrentPoint IsNot Nothing Then Return pPoints.Concat(New TORTERIOPoint() {pCurrentPoint}).ToArray()
            Return pPoints
        End Function
#End Region

#Region "Drawing and hit test"
        Public Overrides Sub Draw(ByVal g As Graphics)
            Dim tScreen() As PointF = ToScreen(DrawnPoints())
            If tScreen.Length > 1 Then
                If pClosed Then
                    If pFilled Then FillArea(g, tScreen)
                    g.DrawPolygon(Document.BrushManager.GetPenForElement(Me), tScreen)
                Else
                    g.DrawLines(Document.BrushManager.GetPenForElement(Me), tScreen)
                End If
            End If
            If MeasureObjects IsNot Nothing Then
                For Each tText As ISHGBase In MeasureObjects
                    tText.Draw(g)
                Next
            End If
        End Sub

        Protected Overridable Sub FillArea(ByVal g As Graphics, ByVal points() As PointF)
            g.FillPolygon(Document.BrushManager.GetBrushForElement(Me), points)
        End Sub

        ''' <summary>The lower left and upper right corner around the points.</summary>
        Public Function Extends() As TORTERIOPoint()
            Return Math.Math.Extends(pPoints)
        End Function

        Public Overrides Function GetBounds() As RectangleF
            Dim tExtends() As TORTERIOPoint = Extends()
            Return RectangleF.FromLTRB(CSng(tExtends(0).X), CSng(tExtends(0).Y), CSng(tExtends(1).X), CSng(tExtends(1).Y))
        End Function

        ''' <summary>
        ''' Hit inside a closed polyline, or within pKlickDist screen units of a side.
        ''' </summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim tP As TORTERIOPoint = Document.TransformPointCAD(Point)
            If tP Is Nothing OrElse pPoints.Length = 0 Then Return False
            If pClosed AndAlso pPoints.Length > 2 AndAlso Math.Math.PointInArea(tP, pPoints) = 1 Then Return True
            Dim tDist As Double = KlickDistCAD()
            If pPoints.Length = 1 Then Return Math.Math.GetDist2d(pPoints(0), tP) <= tDist
            Return Math.Math.GetSegmentPoints(pPoints, pClosed).Any(Function(s) NearSegment(s.Item1, s.Item2, tP, tDist))
        End Function

        ''' <summary>True when a vertex lies in the CAD area.</summary>
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return pPoints.Any(Function(p) Math.Math.PointInArea(p, area) = 1)
        End Function
#End Region

#Region "Grips and moving"
        ''' <summary>One grip per vertex; its index is the vertex number.</summary>
        Protected Overrides Function GripPointLocations() As TORTERIOPoint()
            Return pPoints
        End Function

        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            Dim tPoints() As TORTERIOPoint = CType(pPoints.Clone(), TORTERIOPoint())
            tPoints(GripPoint.Index) = New TORTERIOPoint(Point.X, Point.Y, tPoints(GripPoint.Index).Z)
            Points = tPoints
        End Sub

        Protected Overrides Sub MoveBy(ByVal dx As Double, ByVal dy As Double)
            Points = pPoints.Select(Function(p) New TORTERIOPoint(p.X + dx, p.Y + dy, p.Z)).ToArray()
        End Sub
#End Region

#Region "Measuring"
        ''' <summary>
        ''' Builds the measuring texts into MeasureObjects: those the M_ flags ask for while M_Show
        ''' is on, and the side lengths, point lengths or area whenever the matching argument is
        ''' True. Lengths and area are in CAD units with two decimals, the angle in degrees.
        ''' </summary>
        Public Sub GenerateMeasuringObjects(ByVal SingleLengths As Boolean, ByVal PointLengths As Boolean, ByVal Area As Boolean)
            If MeasureObjects Is Nothing Then MeasureObjects = New TORTERIOHashArrayList
            For Each tOld As ISHGBase In MeasureObjects.ToArray()
                If tOld.Name.StartsWith(MeasureKey) Then MeasureObjects.Remove(tOld.Name)
            Next

            Dim tPoints() As TORTERIOPoint = DrawnPoints().Where(Function(p) p IsNot Nothing).ToArray()
            Dim tSegments = Math.Math.GetSegmentPoints(tPoints, pClosed AndAlso tPoints.Length > 2)
            Dim tRunning As Double = 0
            For i As Integer = 0 To tSegments.Count - 1
                Dim tLength As Double = Math.Math.GetDist2d(tSegments(i).Item1, tSegments(i).Item2)
                tRunning += tLength
                If (pM_Show AndAlso pM_SingleLengths) OrElse SingleLengths Then
                    AddMeasureText("SEG_" & i, Math.Math.GetMidPoint(tSegments(i).Item1, tSegments(i).Item2), Format(tLength, "0.00"))
                End If
                If (pM_Show AndAlso pM_PointLengths) OrElse PointLengths Then
                    AddMeasureText("PNT_" & i, tSegments(i).Item2, Format(tRunning, "0.00"))
                End If
            Next
            If pM_Show AndAlso pM_Angle AndAlso tPoints.Length > 1 Then
                Dim tAngle As Double = Math.Math.AngleFromXAxis(tPoints(0), tPoints(1))
                If tPoints.Length > 2 Then
                    tAngle = Math.Math.AngleFromXAxis(tPoints(1), tPoints(2)) - Math.Math.AngleFromXAxis(tPoints(1), tPoints(0))
                    If tAngle < 0 Then tAngle += 2 * System.Math.PI
                End If
                AddMeasureText("ANGLE", tPoints(If(tPoints.Length > 2, 1, 0)), Format(Math.Math.RadToDegree(tAngle), "0.00") & "°")
            End If
            If ((pM_Show AndAlso pM_Area) OrElse Area) AndAlso tPoints.Length > 2 Then
                Dim tCenter As New TORTERIOPoint(tPoints.Average(Function(p) p.X), tPoints.Average(Function(p) p.Y))
                AddMeasureText("AREA", tCenter, Format(Math.Math.CalcArea(New ArrayList(tPoints)), "0.00"))
            End If
        End Sub

        Private Sub AddMeasureText(ByVal key As String, ByVal p As TORTERIOPoint, ByVal text As String)
            Dim tText As New ISHGText(MeasureKey & key, p, text)
            tText.CadHeight = MeasureTextHeight
            tText.Document = Document
            MeasureObjects.Add(tText, tText.Name)
        End Sub
#End Region

    End Class

End Namespace
