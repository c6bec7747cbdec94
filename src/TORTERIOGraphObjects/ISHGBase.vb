Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' Basis aller Zeichnungsobjekte. The object is its own insertion point: X, Y and Z come from
    ''' TORTERIOPoint, and Rotation is in degrees.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class ISHGBase
        Inherits TORTERIOPoint
        Implements IObjectSyncInfo, IDisposable

#Region "Fields"
        ''' <summary>
        ''' An object created without a name is named from its type tag and this counter.
        ''' </summary>
        Private Shared pCount As Integer

        Private pName As String
        Protected pBlockName As String
        Protected pLayer As TORTERIOLayer
        Protected pChilds As New TORTERIOHashArrayList
        Protected pFixedScreen As Boolean
        Protected pIsReadonly As Boolean
        ''' <summary>The screen place of a FixedScreen object.</summary>
        Protected pScreenPoint As TORTERIOPoint
        Protected pRot As Double
        Private pColorInt As Integer
        Private pUseAcadInstColor As Boolean
        Private pIsGeomGroupSubElement As Boolean
        Private pGewerkID As Integer
        Private _AEDateTime As String
        Private _AEUser As String
        Private _AEComputer As String
        Private _AEComment As String

        ''' <summary>
        ''' The document, the selection, a move or rotation in progress, the draw transform and the
        ''' host's attached data are not saved with the object.
        ''' </summary>
        <NonSerialized()> Protected pDocument As ISHGDocument
        <NonSerialized()> Protected pSelected As Boolean
        <NonSerialized()> Protected pMoveDelta As TORTERIOPoint
        <NonSerialized()> Private pRotateDelta As Double
        <NonSerialized()> Private pMatrix As Matrix3
        <NonSerialized()> Private pMeasureObjects As TORTERIOHashArrayList
        <NonSerialized()> Private pAttachedObjects As Object
        <NonSerialized()> Private _AESuspended As Boolean
#End Region

#Region "Constructors"
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' An empty name is replaced by typeName, "_" and the counter, e.g. "CIRCLE_7".
        ''' </summary>
        Protected Sub New(ByVal Name As String, ByVal typeName As String)
            If String.IsNullOrEmpty(Name) Then
                pName = typeName & "_" & CStr(pCount)
                pCount += 1
            Else
                pName = Name
            End If
            SetAEInfo()
        End Sub

        ''' <summary>Puts the object at p: X, Y and Z.</summary>
        Protected Sub SetPoint(ByVal p As TORTERIOPoint)
            X = p.X
            Y = p.Y
            Z = p.Z
        End Sub
#End Region

#Region "Properties"
        Public Shared ReadOnly Property Count() As Integer
            Get
                Return pCount
            End Get
        End Property

        Public Shared Sub SetCount(ByVal value As Integer)
            pCount = value
        End Sub

        Public Property Name() As String
            Get
                Return pName
            End Get
            Set(ByVal value As String)
                pName = value
            End Set
        End Property

        Public Property Document() As ISHGDocument
            Get
                Return pDocument
            End Get
            Set(ByVal value As ISHGDocument)
                pDocument = value
            End Set
        End Property

        Public ReadOnly Property Layer() As TORTERIOLayer
            Get
                Return pLayer
            End Get
        End Property

        ''' <summary>
        ''' Setting the name takes that layer from the document's layer manager, which creates it
        ''' when it is new. Without a document the object keeps a layer of its own by that name.
        ''' </summary>
        Public Property LayerName() As String
            Get
                Return If(pLayer Is Nothing, "", pLayer.Name)
            End Get
            Set(ByVal value As String)
                If pDocument IsNot Nothing AndAlso pDocument.LayerManager IsNot Nothing Then
                    pLayer = pDocument.LayerManager.GetLayer(value)
                ElseIf pLayer Is Nothing OrElse pLayer.Name <> value Then
                    pLayer = New TORTERIOLayer(value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' False only while printing on a layer that is not printable.
        ''' </summary>
        Public ReadOnly Property LayerPlotable() As Boolean
            Get
                Return pLayer Is Nothing OrElse pLayer.PrintAble OrElse pDocument Is Nothing OrElse Not pDocument.IsPrinting
            End Get
        End Property

        Public Overrides Property Rotation() As Double
            Get
                Return pRot + pRotateDelta
            End Get
            Set(ByVal value As Double)
                pRot = value
            End Set
        End Property

        Public Property BlockName() As String
            Get
                Return pBlockName
            End Get
            Set(ByVal value As String)
                pBlockName = value
            End Set
        End Property

        ''' <summary>
        ''' The object's own colour as ARGB. 0 means the colour of the layer.
        ''' </summary>
        Public Property ColorInt() As Integer
            Get
                Return pColorInt
            End Get
            Set(ByVal value As Integer)
                pColorInt = value
            End Set
        End Property

        ''' <summary>Inside a block, take the colour of the group instance.</summary>
        Public Property UseAcadInstColor() As Boolean
            Get
                Return pUseAcadInstColor
            End Get
            Set(ByVal value As Boolean)
                pUseAcadInstColor = value
            End Set
        End Property

        Public Property IsGeomGroupSubElement() As Boolean
            Get
                Return pIsGeomGroupSubElement
            End Get
            Set(ByVal value As Boolean)
                pIsGeomGroupSubElement = value
            End Set
        End Property

        ''' <summary>The trade (Gewerk) the object belongs to.</summary>
        Public Property GewerkID() As Integer
            Get
                Return pGewerkID
            End Get
            Set(ByVal value As Integer)
                pGewerkID = value
            End Set
        End Property

        ''' <summary>
        ''' A fixed-screen object keeps its place on the screen; setting it records that place.
        ''' </summary>
        Public Property FixedScreen() As Boolean
            Get
                Return pFixedScreen
            End Get
            Set(ByVal value As Boolean)
                pFixedScreen = value
                If value AndAlso pDocument IsNot Nothing Then
                    pScreenPoint = TORTERIOPoint.FromPointF(pDocument.TransformPoint(Me))
                End If
            End Set
        End Property

        ''' <summary>Read-only objects are not deleted and their grips do not move.</summary>
        Public Property IsReadonly() As Boolean
            Get
                Return pIsReadonly
            End Get
            Set(ByVal value As Boolean)
                pIsReadonly = value
            End Set
        End Property

        Public ReadOnly Property Selected() As Boolean
            Get
                Return pSelected
            End Get
        End Property

        ''' <summary>
        ''' Set while the object is drawn as part of a group instance. Nothing draws the object as
        ''' it is.
        ''' </summary>
        Public Property Matrix() As Matrix3
            Get
                Return pMatrix
            End Get
            Set(ByVal value As Matrix3)
                pMatrix = value
            End Set
        End Property

        ''' <summary>Measuring objects drawn with this object, by key.</summary>
        Public Property MeasureObjects() As TORTERIOHashArrayList
            Get
                Return pMeasureObjects
            End Get
            Set(ByVal value As TORTERIOHashArrayList)
                pMeasureObjects = value
            End Set
        End Property

        ''' <summary>The host's data behind the object. Only objects with it are reported by hit tests.</summary>
        Public Property AttachedObjects() As Object
            Get
                Return pAttachedObjects
            End Get
            Set(ByVal value As Object)
                pAttachedObjects = value
            End Set
        End Property

        Public Overridable ReadOnly Property CanSerialize() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property ShowGripPoints() As Object
            Get
                Return True
            End Get
        End Property

        Public MustOverride ReadOnly Property GraphObjectType() As GraphObjectType
#End Region

#Region "Drawing and hit test"

        Public MustOverride Sub Draw(ByVal g As Graphics)

        ''' <summary>The bounding box in CAD units.</summary>
        Public MustOverride Function GetBounds() As RectangleF

        ''' <summary>Point is a screen point.</summary>
        Public MustOverride Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean

        ''' <summary>-1: the point is not on the object.</summary>
        Public Overridable Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
            Return -1
        End Function

        ''' <summary>True when the insertion point lies in the CAD area.</summary>
        Public Overridable Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return Math.Math.PointInArea(Me, area) = 1
        End Function

        ''' <summary>
        ''' CAD point to screen: a move in progress is added, then Matrix (inside a group instance)
        ''' is applied, then the document's transform.
        ''' </summary>
        Protected Function ToScreen(ByVal p As TORTERIOPoint) As PointF
            Dim tP As TORTERIOPoint = p
            If pMoveDelta IsNot Nothing Then tP = New TORTERIOPoint(tP.X + pMoveDelta.X, tP.Y + pMoveDelta.Y)
            If pMatrix IsNot Nothing Then tP = pMatrix.ConvertPoint(tP)
            Return pDocument.TransformPoint(tP)
        End Function

        Protected Function ToScreen(ByVal points() As TORTERIOPoint) As PointF()
            Return points.Select(Function(p) ToScreen(p)).ToArray()
        End Function

        ''' <summary>
        ''' The screen path of the ellipse with the radii rx and ry around the CAD point center, or
        ''' of its arc from startAngle through sweepAngle (degrees, counter-clockwise from the X
        ''' axis). It is mapped as ToScreen maps points, so a turned or scaled block turns and
        ''' scales it too.
        ''' </summary>
        Protected Function ToScreenEllipse(ByVal center As TORTERIOPoint, ByVal rx As Double, ByVal ry As Double, Optional ByVal startAngle As Double = 0, Optional ByVal sweepAngle As Double = 360) As Drawing2D.GraphicsPath
            Dim tC As PointF = ToScreen(center)
            Dim tX As PointF = ToScreen(New TORTERIOPoint(center.X + 1, center.Y))
            Dim tY As PointF = ToScreen(New TORTERIOPoint(center.X, center.Y + 1))
            Dim tPath As New Drawing2D.GraphicsPath
            ' GDI+ refuses an arc of no width or height; such an object draws nothing.
            If rx <> 0 AndAlso ry <> 0 Then tPath.AddArc(CSng(-rx), CSng(-ry), CSng(2 * rx), CSng(2 * ry), CSng(startAngle), CSng(sweepAngle))
            tPath.Transform(New Drawing2D.Matrix(tX.X - tC.X, tX.Y - tC.Y, tY.X - tC.X, tY.Y - tC.Y, tC.X, tC.Y))
            Return tPath
        End Function

        ''' <summary>The CAD rectangle under a screen rectangle.</summary>
        Protected Function ToCADBounds(ByVal screen As RectangleF) As RectangleF
            Dim tP1 As TORTERIOPoint = pDocument.TransformPointCAD(New PointF(screen.Left, screen.Bottom))
            Dim tP2 As TORTERIOPoint = pDocument.TransformPointCAD(New PointF(screen.Right, screen.Top))
            Return RectangleF.FromLTRB(CSng(tP1.X), CSng(tP1.Y), CSng(tP2.X), CSng(tP2.Y))
        End Function

        ''' <summary>
        ''' The CAD length of ISHGDocument.pKlickDist screen units, the reach of a hit test.
        ''' </summary>
        Protected Function KlickDistCAD() As Double
            Return Math.Math.GetDist2d(pDocument.TransformPointCAD(New PointF(0, 0)), pDocument.TransformPointCAD(New PointF(ISHGDocument.pKlickDist, 0)))
        End Function

        ''' <summary>True when p lies within dist of the segment from a to b.</summary>
        Protected Shared Function NearSegment(ByVal a As TORTERIOPoint, ByVal b As TORTERIOPoint, ByVal p As TORTERIOPoint, ByVal dist As Double) As Boolean
            Dim tFoot As TORTERIOPoint = Nothing
            Dim tNormal As Double = Math.Math.NormalDist(a, b, p, tFoot)
            Return (tNormal >= 0 AndAlso tNormal <= dist) OrElse Math.Math.GetDist2d(a, p) <= dist OrElse Math.Math.GetDist2d(b, p) <= dist
        End Function
#End Region

#Region "Selection"
        ''' <summary>The CAD points that get a grip when the object is selected.</summary>
        Protected Overridable Function GripPointLocations() As TORTERIOPoint()
            Return New TORTERIOPoint() {New TORTERIOPoint(X, Y)}
        End Function

        Public Overridable Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            ' An object already selected keeps its grips and is not added again.
            If Document.SelectedObjects.ContainsKey(Name) Then Exit Sub
            If CBool(ShowGripPoints) Then
                Dim tLocations() As TORTERIOPoint = GripPointLocations()
                For i As Integer = 0 To tLocations.Length - 1
                    Document.GripPoints.Add(New ISHGGripPoint(tLocations(i), Document, i, Me, pIsReadonly), Name & "_GRIP_" & CStr(i))
                Next
            End If
            Document.Add2SelectedObject(Me, False, MultiSelect)
            pSelected = True
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overridable Sub DeselectMe()
            For Each tGrip As ISHGGripPoint In Document.GripPoints.ToArray()
                If tGrip.BaseObject Is Me Then Document.GripPoints.Remove(CObj(tGrip))
            Next
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub
#End Region

#Region "Move, rotate, copy"
        ''' <summary>
        ''' Only the offset is kept; it is drawn, and MoveEnd applies it.
        ''' </summary>
        Public Overridable Sub MoveDelta(ByVal Point As TORTERIOPoint)
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overridable Sub MoveEnd()
            If pMoveDelta IsNot Nothing Then
                MoveBy(pMoveDelta.X, pMoveDelta.Y)
                pMoveDelta = Nothing
                SetAEInfo()
            End If
        End Sub

        ''' <summary>Shifts the object's geometry by dx, dy.</summary>
        Protected Overridable Sub MoveBy(ByVal dx As Double, ByVal dy As Double)
            X += dx
            Y += dy
        End Sub

        ''' <summary>
        ''' The angle in degrees since the rotation started; Rotation shows it until RotateEnd.
        ''' </summary>
        Public Overridable Sub RotateDelta(ByVal radDegree As Double)
            pRotateDelta = radDegree
        End Sub

        Public Overridable Sub RotateEnd(ByVal abort As Boolean)
            If Not abort Then pRot += pRotateDelta
            pRotateDelta = 0
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' A copy on the same layer, added to the document under a new name.
        ''' </summary>
        Public Overridable Function Copy() As Object
            Dim tCopy As ISHGBase = CloneObject()
            Document.AddGraphObject(tCopy, LayerName)
            Return tCopy
        End Function

        ''' <summary>
        ''' A deep copy of the saved state. It belongs to no document and is not selected.
        ''' </summary>
        Protected Function CloneObject() As ISHGBase
            Using tStream As New IO.MemoryStream()
                Dim tFormatter As New BinaryFormatter(Nothing, New StreamingContext(StreamingContextStates.Clone))
                tFormatter.Serialize(tStream, Me)
                tStream.Position = 0
                Return CType(tFormatter.Deserialize(tStream), ISHGBase)
            End Using
        End Function

        ''' <summary>
        ''' Gives target this object's layer, colour, trade and flags. Name, place and rotation stay.
        ''' </summary>
        Protected Sub CopyBase(ByRef target As ISHGBase)
            target.LayerName = LayerName
            target.pColorInt = pColorInt
            target.pUseAcadInstColor = pUseAcadInstColor
            target.pGewerkID = pGewerkID
            target.pIsReadonly = pIsReadonly
            target.pFixedScreen = pFixedScreen
            target.pScreenPoint = pScreenPoint
        End Sub

        ''' <summary>
        ''' A name no object of the document has yet: name itself, else name_1, name_2 and so on.
        ''' </summary>
        Public Function CopyName(ByVal name As String, ByVal index As Integer) As String
            Dim tName As String = If(index = 0, name, name & "_" & CStr(index))
            If pDocument IsNot Nothing AndAlso pDocument.GraphObjects.ContainsKey(tName) Then
                Return CopyName(name, index + 1)
            End If
            Return tName
        End Function
#End Region

#Region "Children"
        Public Overridable Sub AddChild(ByVal Child As ISHGBase)
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overridable Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overridable Sub UpdateChilds()
        End Sub
#End Region

#Region "Serialization"
        ''' <summary>
        ''' Writes every serializable field of the runtime type, base classes included, leaving
        ''' out the NonSerialized ones.
        ''' </summary>
        Protected Sub GetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Dim tMembers() As MemberInfo = FormatterServices.GetSerializableMembers(Me.GetType(), context)
            Dim tValues() As Object = FormatterServices.GetObjectData(Me, tMembers)
            For i As Integer = 0 To tMembers.Length - 1
                info.AddValue(MemberKey(tMembers(i)), tValues(i))
            Next
        End Sub

        Protected Sub SetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Dim tMembers() As MemberInfo = FormatterServices.GetSerializableMembers(Me.GetType(), context)
            Dim tValues(tMembers.Length - 1) As Object
            For i As Integer = 0 To tMembers.Length - 1
                tValues(i) = info.GetValue(MemberKey(tMembers(i)), CType(tMembers(i), FieldInfo).FieldType)
            Next
            FormatterServices.PopulateObjectMembers(Me, tMembers, tValues)
        End Sub

        ''' <summary>Fields of the same name in base and subclass get different keys.</summary>
        Private Shared Function MemberKey(ByVal member As MemberInfo) As String
            Return member.DeclaringType.Name & "+" & member.Name
        End Function
#End Region

#Region "Change stamps"
        Public Sub SetAEInfo()
            ' While suspended, changes leave the stamp untouched.
            If Not _AESuspended Then
                _AEDateTime = Format(Now, "yyyyMMddHHmmss")
                _AEUser = Utilites.Info.UserName
                _AEComputer = Utilites.Info.MachineName
            End If
        End Sub

        Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
            _AEComment = Comment
        End Sub

        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub

        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub
#End Region

        ''' <summary>
        ''' Called on Abort before a partly drawn object is removed: drops its selection, grips,
        ''' measuring objects and pending move.
        ''' </summary>
        Public Sub CleanAbort()
            If pSelected AndAlso pDocument IsNot Nothing Then DeselectMe()
            pMeasureObjects = Nothing
            pMoveDelta = Nothing
        End Sub

        ''' <summary>Lets go of the document and the objects held for it.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            pMeasureObjects = Nothing
            pAttachedObjects = Nothing
            pMatrix = Nothing
            pDocument = Nothing
        End Sub

    End Class

End Namespace
