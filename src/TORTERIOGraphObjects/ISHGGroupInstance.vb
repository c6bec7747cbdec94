' Represents one placed occurrence of a group definition. The definition is looked up by BlockName
' in Document.GeomGroupDefinitions, and the occurrence carries its own insertion point, X and Y
' scale, rotation and attribute texts. Position, scale and rotation feed a Matrix3 that Draw
' builds on demand and hands to the definition's geometries. The position, scale and rotation
' setters clear Matrix so the next Draw rebuilds it, and DrawTextParts reuses whatever Matrix Draw
' left. Moving and rotating run as a preview and then a commit: MoveDelta and RotateDelta hold a
' temporary offset or angle that Draw, Extends and Rotation fold in, MoveEnd commits the offset,
' and RotateEnd commits the angle or, on abort, discards it. Selection puts grip points into the
' document under string keys that SelectMe, DeselectMe, DrawGripPoints and MoveGripPoint each
' build the same way, so the key format must stay identical in all four.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' Saved state goes through the base class's GetObjectDataInternal and SetObjectDataInternal,
    ''' and OnDeserialization finishes linking the attributes once the whole object graph has been
    ''' read.
    ''' </summary>
    <Serializable()> Public Class ISHGGroupInstance
        Inherits ISHGBase
        Implements ISerializable, IDeserializationCallback
        Implements ISnapPointPopulate, IGripPointMove

        Private pFilled As Boolean = False
        ''' <summary>
        ''' Insertion point, set at creation or through BasePoint; the BasePoint setter, MoveEnd and
        ''' MoveGripPoint keep it in step with X and Y.
        ''' </summary>
        Private pBasePoint As TORTERIOPoint

        ''' <summary>
        ''' Scale factors handed to Matrix3; the default of 1 leaves the definition at its own size.
        ''' </summary>
        Private pScaleX As Double = 1
        Private pScaleY As Double = 1

        <NonSerialized()> _
        Private pInRotate As Boolean = False
        <NonSerialized()> _
        Private pRotateDelta As Double = 0
        ''' <summary>
        ''' Attribute texts owned by this instance, held as ISHGAttribute items and created empty on
        ''' the first read of Attributes.
        ''' </summary>
        Private pAttributes As ArrayList
        <NonSerialized()> _
        Private pAttributesSynced As Boolean = False

        ''' <summary>
        ''' Cache of the texts drawn for this instance, built by TextElements; it is not serialized,
        ''' so it is rebuilt after a load.
        ''' </summary>
        <NonSerialized()> _
        Private pTextElements As List(Of ISHGSingleText)
        '========================================================================================
        ' Purpose: Default Constructor
        '========================================================================================
        Public Sub New()
            ' The type text GROUP_INS passed to the base is the same text that the grip point keys
            ' in this class are built from.
            MyBase.New("", "GROUP_INS")
            pBlockName = ""
        End Sub


        '========================================================================================
        ' Purpose: Initiates a New Instance of a GroupDefinition
        '========================================================================================
        Public Sub New(ByVal Name As String, ByVal BlockName As String, ByVal Point As TORTERIOPoint)
            MyBase.New(Name, "GROUP_INS")
            ' Writing through the overriding X, Y and Z setters clears Matrix, so the first Draw
            ' builds the transform from this point.
            Me.X = Point.X
            Me.Y = Point.Y
            Me.Z = Point.Z
            pBasePoint = Point
            pBlockName = BlockName
        End Sub


        '========================================================================================
        ' Purpose: Property - X for ProprtyBrowser
        '========================================================================================
        <System.ComponentModel.DisplayName("X"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Overrides Property X() As Double
            Get
                Return MyBase.X
            End Get
            Set(ByVal Value As Double)
                MyBase.X = Value
                Matrix = Nothing
            End Set
        End Property

        '========================================================================================
        ' Purpose: Property - Y for ProprtyBrowser
        '========================================================================================
        <System.ComponentModel.DisplayName("Y"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Overrides Property Y() As Double
            Get
                Return MyBase.Y
            End Get
            Set(ByVal Value As Double)
                MyBase.Y = Value
                Matrix = Nothing
            End Set
        End Property

        '========================================================================================
        ' Purpose: Property - Z for ProprtyBrowser
        '========================================================================================
        <System.ComponentModel.DisplayName("Z"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Overrides Property Z() As Double
            Get
                Return MyBase.Z
            End Get
            Set(ByVal Value As Double)
                MyBase.Z = Value
                Matrix = Nothing
            End Set
        End Property

        '========================================================================================
        ' Purpose: Property - Rotation for ProprtyBrowser
        '========================================================================================
        <System.ComponentModel.DisplayName("Rotation"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Overrides Property Rotation() As Double
            Get
                ' During a rotation preview this returns the stored angle plus the preview angle,
                ' e.g. 30 plus 15 gives 45, and that sum is what Draw and Extends feed into
                ' Matrix3; the setter writes only the stored angle.
                Return MyBase.Rotation + pRotateDelta
            End Get
            Set(ByVal Value As Double)
                MyBase.Rotation = Value
                Matrix = Nothing
            End Set
        End Property

        '========================================================================================
        ' Purpose: Very first Point of object on XYZ-Coordinate (for creation)
        '========================================================================================
        <System.ComponentModel.DisplayName("BasisPunkt"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Property BasePoint() As TORTERIOPoint
            Get
                Return pBasePoint
            End Get
            Set(ByVal Value As TORTERIOPoint)
                ' X, Y and Z go through their setters, each of which clears Matrix, and SetAEInfo
                ' runs after all three so it sees the whole new position.
                pBasePoint = Value
                X = pBasePoint.X
                Y = pBasePoint.Y
                Z = pBasePoint.Z
                SetAEInfo()
            End Set
        End Property


        '========================================================================================
        ' Purpose: XScale Factor
        '========================================================================================
        <System.ComponentModel.DisplayName("Skalierung X"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Property ScaleX() As Double
            Get
                Return pScaleX
            End Get
            Set(ByVal Value As Double)
                pScaleX = Value
                Matrix = Nothing
            End Set
        End Property

        '========================================================================================
        ' Purpose: YScale Factor
        '========================================================================================
        <System.ComponentModel.DisplayName("Skalierung Y"), _
         System.ComponentModel.Category("Geometrie")> _
        Public Property ScaleY() As Double
            Get
                Return pScaleY
            End Get
            Set(ByVal Value As Double)
                pScaleY = Value
                Matrix = Nothing
            End Set
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public Property Attributes() As ArrayList
            Get
                ' Because the list is created on first read, this getter never returns Nothing,
                ' even after Nothing was assigned, so the For Each loops over it need no check.
                If pAttributes Is Nothing Then
                    pAttributes = New ArrayList
                End If
                Return pAttributes
            End Get
            Set(ByVal Value As ArrayList)
                pAttributes = Value
            End Set
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return TORTERIO.BeldeTo.GraphObjectType.GroupInstance
            End Get
        End Property
        '
        Public Sub RefreshAttributeValues()

            ' Copies values from AttachedObjects.ThemeFieldValColl into the attributes, looking
            ' each one up by its AcadTag and writing Text only when it differs; nothing happens
            ' when AttachedObjects is Nothing.
            If Not Me.AttachedObjects Is Nothing Then
                For Each Attribute As ISHGAttribute In Me.Attributes
                    ' Any exception, such as a failed cast of ThemeFieldValColl, is swallowed per
                    ' attribute, so that attribute is skipped and the loop goes on.
                    Try
                        Dim attTag As String = Attribute.AcadTag
                        Dim attrValues As TORTERIO.TORTERIOCollections.TORTERIOStringDictonary = _
                            CType(Me.AttachedObjects.ThemeFieldValColl, TORTERIO.TORTERIOCollections.TORTERIOStringDictonary)

                        If Not attrValues Is Nothing Then
                            If Attribute.Text <> attrValues(attTag) Then
                                Attribute.Text = attrValues(attTag)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        End Sub
        '
        Private Sub UpdateAttributeParents()

            ' Re-links every attribute to this instance and its current Name, wrapping each change
            ' in the attribute's SuspendAE and ResumeAE; OnDeserialization and Copy both rely on
            ' this.
            If Not Attributes Is Nothing AndAlso Attributes.Count > 0 Then
                For Each Attribute As ISHGAttribute In Attributes
                    Attribute.SuspendAE()
                    Attribute.Parent = Me
                    Attribute.ParentElementName = Name
                    Attribute.ResumeAE()
                Next
            End If
        End Sub

        Private ReadOnly Property TextElements() As List(Of ISHGSingleText)
            Get
                ' Rebuilt when missing, or when an attribute is not in the cached list, meaning
                ' attributes were added since. The list is the definition's texts joined with this
                ' instance's attributes. Union drops entries that compare equal.
                If Me.pTextElements Is Nothing OrElse _
                   (Not Me.Attributes Is Nothing AndAlso Not Me.Attributes.Cast(Of ISHGSingleText)().All(AddressOf Me.pTextElements.Contains)) Then

                    Dim GeomDef As ISHGGroupDefinition = _
                        CType(Document.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)

                    ' Union yields the definition's own text objects, which every instance with
                    ' the same BlockName shares, so per-instance settings on them have to be
                    ' applied again before each use, as DrawTextParts does.
                    Me.pTextElements = _
                        New List(Of ISHGSingleText) _
                        (GeomDef.TextElementDefinitions.Union(CType(Attributes, IEnumerable).Cast(Of Object).Select(Function(elemAtt) CType(elemAtt, ISHGSingleText))))
                    Return Me.pTextElements
                Else
                    Return Me.pTextElements
                End If
            End Get
        End Property


        '========================================================================================
        ' Purpose: Draws the Object on the Screen
        '========================================================================================
        Public Overrides Sub Draw(ByVal g As Graphics)

            ' Nothing is drawn when the definition is missing or ExtendError is True; the culling
            ' below applies only to screen output, so printing draws every instance that passes
            ' this check.
            If Document.GeomGroupDefinitions.ContainsKey(BlockName) AndAlso Not ExtendError() Then
                If Not Document.IsPrinting Then
                    Dim tScreenPoints() As PointF = ExtendsScreen()
                    ' Skips instances whose corners 0 and 2 lie less than 5 pixels apart on both
                    ' axes; for example, corners at (100,100) and (103,104) are skipped.
                    If System.Math.Abs(tScreenPoints(0).X - tScreenPoints(2).X) < 5 AndAlso System.Math.Abs(tScreenPoints(0).Y - tScreenPoints(2).Y) < 5 Then
                        Exit Sub
                    End If
                    ' The screen extents are turned back by the document's view rotation about
                    ' RotationNullPoint, so they are in the same frame as ViewPortScreen for the
                    ' overlap test.
                    If Not Document.Rotation = 0 Then
                        tScreenPoints = TORTERIO.BeldeTo.Math.Math.RotatePoints(Document.RotationNullPoint.ToPointF, tScreenPoints, -Document.Rotation)
                    End If

                    Dim tViewPort() As TORTERIOPoint = Document.ViewPortScreen.ToPointArray

                    Dim quad1 As New TORTERIO.BeldeTo.Math.RectangleIntersectionTest.Quadrilateral(tScreenPoints(0), tScreenPoints(1), tScreenPoints(2), tScreenPoints(3))
                    Dim quad2 As New TORTERIO.BeldeTo.Math.RectangleIntersectionTest.Quadrilateral(tViewPort(0).ToPointF, tViewPort(1).ToPointF, tViewPort(2).ToPointF, tViewPort(3).ToPointF)
                    ' An instance whose extent quadrilateral does not overlap the viewport is not
                    ' drawn.
                    If Not TORTERIO.BeldeTo.Math.RectangleIntersectionTest.IntersectionTest.CheckRectRectIntersection(quad1, quad2) Then
                        Exit Sub
                    End If
                End If
                Dim GeomDef As ISHGGroupDefinition = CType(Document.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)
                ' The cached Matrix is reused while no move preview is active. During a move it is
                ' rebuilt on every call with the offset added, and because MoveEnd's X and Y
                ' setters clear it, the first draw after a move rebuilds it from the committed
                ' position.
                If pMoveDelta Is Nothing AndAlso Matrix Is Nothing Then
                    Matrix = New Matrix3(X, Y, ScaleX, ScaleY, Rotation)
                ElseIf Not pMoveDelta Is Nothing Then
                    Matrix = New Matrix3(X + pMoveDelta.X, Y + pMoveDelta.Y, ScaleX, ScaleY, Rotation)
                End If
                ' The selection border is painted before the geometry, so the geometry lies on top
                ' of it.
                If pSelected Then
                    DrawSelectionBorder(g)
                End If
                ' Every instance with this BlockName shares the definition's geometries, so
                ' Document, Matrix and, where UseAcadInstColor is set, the color are assigned
                ' again before each Draw call.
                For Each Geom As ISHGBase In GeomDef.GeometryDefinitions
                    If Geom.UseAcadInstColor Then
                        Geom.ColorInt = Me.ColorInt
                    End If
                    Geom.IsGeomGroupSubElement = True
                    Geom.Document = Document
                    Geom.Matrix = Matrix
                    Geom.Draw(g)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Draws the definition's texts and this instance's attributes with the given renderer, and
        ''' skips the whole pass unless at least one element reports IsTextDrawable.
        ''' </summary>
        Public Sub DrawTextParts(ntr As NativeTextRenderer)
            Dim containsDrawable As Boolean = False
            For Each sg As ISHGSingleText In Me.TextElements
                If sg.IsTextDrawable Then
                    containsDrawable = True
                    Exit For
                End If
            Next
            If containsDrawable Then
                Dim isVisible As Boolean = True
                ' Each element first gets this instance's BlockName, color and Matrix, since
                ' definition texts are shared. Matrix is the one Draw last built, so it is Nothing
                ' if Draw has not run since the last position, scale or rotation change.
                For Each sg As ISHGSingleText In Me.TextElements
                    sg.BlockName = Me.BlockName
                    If sg.UseAcadInstColor Then
                        sg.ColorInt = Me.ColorInt
                    End If
                    sg.IsGeomGroupSubElement = True
                    sg.Document = Document
                    sg.Matrix = Matrix
                    isVisible = True
                    ' Only attributes can be hidden, and other text types count as visible; empty
                    ' texts are never drawn.
                    If sg.TextType = ISHGSingleText.TextTypes.Attribute Then
                        isVisible = Not DirectCast(sg, ISHGAttribute).Invisible
                    End If
                    If isVisible AndAlso sg.Text <> String.Empty Then
                        sg.Draw(ntr)
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Paints a half-transparent red fill and a red outline, padded 2 pixels, around the screen
        ''' extents; any exception is swallowed, so a failure leaves the border undrawn.
        ''' </summary>
        Public Sub DrawSelectionBorder(ByVal g As System.Drawing.Graphics)
            Try
                If Not ExtendError() Then
                    Dim _Extends() As PointF = ExtendsScreen()
                    If Not _Extends Is Nothing Then
                        Dim screenInsertionPoint As TORTERIOPoint = TORTERIOPoint.FromPointF(Document.TransformPoint(Me))
                        For i As Integer = 0 To _Extends.Length - 1
                            ' The corners are turned by Rotation about the insertion point's
                            ' screen position, padded in that turned frame, then turned back by
                            ' the same angle.
                            _Extends(i) = TORTERIO.BeldeTo.Math.Math.RotateVector(screenInsertionPoint, TORTERIOPoint.FromPointF(_Extends(i)), TORTERIO.BeldeTo.Math.Math.DegreeToRad(Rotation)).ToPointF
                        Next
                        Dim diff As Single = 2
                        Dim newRect() As PointF = New PointF(3) {}
                        ' Each corner moves diff pixels on both axes: corner 0 by (-2,+2), corner
                        ' 1 by (+2,+2), corner 2 by (+2,-2) and corner 3 by (-2,-2); for example,
                        ' corner 1 at (50,40) becomes (52,42).
                        newRect(0) = New PointF(_Extends(0).X - diff, _Extends(0).Y + diff)
                        newRect(1) = New PointF(_Extends(1).X + diff, _Extends(1).Y + diff)
                        newRect(2) = New PointF(_Extends(2).X + diff, _Extends(2).Y - diff)
                        newRect(3) = New PointF(_Extends(3).X - diff, _Extends(3).Y - diff)
                        For i As Integer = 0 To _Extends.Length - 1
                            newRect(i) = TORTERIO.BeldeTo.Math.Math.RotateVector(screenInsertionPoint, TORTERIOPoint.FromPointF(newRect(i)), TORTERIO.BeldeTo.Math.Math.DegreeToRad(-Rotation)).ToPointF
                        Next
                        ' Alpha 128 makes the fill half transparent, and Using disposes the brush
                        ' and pen after painting.
                        Using tBrush As New SolidBrush(Color.FromArgb(128, 200, 0, 0)), tPen As New Pen(Color.Red, 2)
                            g.FillPolygon(tBrush, newRect)
                            g.DrawPolygon(tPen, newRect)
                        End Using
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

        '========================================================================================
        ' Purpose: Gets the BoundingBox of the Object as Rectangle
        '========================================================================================
        Public Overrides Function GetBounds() As System.Drawing.RectangleF

            Dim tExtends() As TORTERIOPoint

            tExtends = Me.Extends
            If Not tExtends Is Nothing AndAlso tExtends.Length > 1 Then
                ' Width and height are the side lengths from corner 0 to corner 1 and from corner
                ' 0 to corner 3, anchored at corner 0; corners (100,50), (120,50), (120,60) and
                ' (100,60) give the rectangle (100, 50, 20, 10).
                Dim dX As Double = TORTERIO.BeldeTo.Math.Math.GetDist2d(tExtends(1), tExtends(0))
                Dim dY As Double = TORTERIO.BeldeTo.Math.Math.GetDist2d(tExtends(3), tExtends(0))
                Return New RectangleF(CSng(tExtends(0).X), CSng(tExtends(0).Y), CSng(dX), CSng(dY))
            Else
                ' Without extents, the rectangle is the base point alone, with no size.
                Return New RectangleF(CSng(Me.pBasePoint.X), CSng(Me.pBasePoint.Y), 0, 0)
            End If

        End Function

        '========================================================================================
        ' Purpose: Check if Point is Inside The Object
        '========================================================================================
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            ' The point is passed through Document.TransformPointCAD and then tested against the
            ' four transformed extent corners. ExtendError, a Nothing from that call, a missing
            ' definition or missing extents all give False.
            If ExtendError() Then
                Return False
            End If
            Dim tPointTransorm As TORTERIOPoint = Document.TransformPointCAD(Point)
            If tPointTransorm Is Nothing Then
                Return False
            End If
            If Document.GeomGroupDefinitions.ContainsKey(BlockName) Then
                Dim tExtends() As TORTERIOPoint = Me.Extends()
                If Not tExtends Is Nothing AndAlso tExtends.Length > 1 Then
                    ' Only a PointInArea result of exactly 1 counts as inside.
                    Return (TORTERIO.BeldeTo.Math.Math.PointInArea(tPointTransorm, tExtends) = 1)
                End If
            End If
            Return False
        End Function

        '========================================================================================
        ' Purpose: Checks if Point is On Object (Like area detection sync anchor)
        '========================================================================================
        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer

            Return -1
        End Function


        '========================================================================================
        ' Purpose: Determines if the Object is inside the given area
        '========================================================================================
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return False
        End Function


        ''' <summary>
        ''' Builds four corners from the definition's two extent points in the order Extents(0),
        ''' (Extents(1).X, Extents(0).Y), Extents(1), (Extents(0).X, Extents(1).Y); extents (0,0)
        ''' and (10,5) give (0,0), (10,0), (10,5), (0,5). Those corners are then mapped into place.
        ''' Returns Nothing when the definition or its extents are missing.
        ''' </summary>
        Public Function Extends() As TORTERIOPoint()

            If Document.GeomGroupDefinitions.ContainsKey(BlockName) Then
                Dim tGeomDef As ISHGGroupDefinition = CType(Document.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)
                If Not tGeomDef.Extents Is Nothing Then

                    Dim list As New List(Of TORTERIOPoint)
                    list.Add(tGeomDef.Extents(0))
                    list.Add(New TORTERIOPoint(tGeomDef.Extents(1).X, tGeomDef.Extents(0).Y))
                    list.Add(tGeomDef.Extents(1))
                    list.Add(New TORTERIOPoint(tGeomDef.Extents(0).X, tGeomDef.Extents(1).Y))

                    ' A fresh Matrix3 that includes any move preview is built here instead of
                    ' using the cached Matrix, so the result is current even before Draw has run.
                    Dim tMatrix As Matrix3
                    If pMoveDelta Is Nothing Then
                        tMatrix = New Matrix3(X, Y, ScaleX, ScaleY, Rotation)
                    Else
                        tMatrix = New Matrix3(X + pMoveDelta.X, Y + pMoveDelta.Y, ScaleX, ScaleY, Rotation)
                    End If
                    Return tMatrix.ConvertPoints(list.ToArray)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Screen-space version of Extends, mapped through Document.TransformPoints; it is
        ''' Nothing-based on Extends, so callers depend on the definition and its extents being
        ''' present.
        ''' </summary>
        Public Function ExtendsScreen() As PointF()
            Return ExtendsScreen(Me)
        End Function


        '========================================================================================
        ' Purpose: Returns the Screen Extends of a Text-Object
        '========================================================================================
        Public Shared Function ExtendsScreen(ByVal tbase As ISHGGroupInstance) As PointF()

            Dim points() As TORTERIOPoint = tbase.Extends
            Return tbase.Document.TransformPoints(points)

        End Function

        '========================================================================================
        ' Purpose: Removes the Selection Relates objects from the Maindocument
        '========================================================================================
        Public Overrides Sub DeselectMe()

            ' These keys must match the ones SelectMe builds; for Name G1 and an attribute TAG
            ' they are G1GROUP_INS_0 and G1__TAG_ATT_GROUP_INS_0. Invisible attributes are skipped
            ' because they got no grip.
            Me.Document.GripPoints.Remove(Name & "GROUP_INS" & "_0")
            For Each Attribute As ISHGAttribute In Me.Attributes
                If Not Attribute.Invisible Then
                    Me.Document.GripPoints.Remove(Me.Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0))
                End If
            Next
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()

        End Sub

        '========================================================================================
        ' Purpose: Adds the current Selected object to the selectionArray and the GripPoints
        '========================================================================================
        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)

            ' An instance that is already selected, or whose ExtendError is True, is left alone,
            ' so repeated calls add no duplicate grips.
            If Document.SelectedObjects.ContainsKey(Name) OrElse ExtendError() Then Exit Sub
            If CBool(ShowGripPoints) Then
                ' Round grip at the insertion point with no Tag; MoveGripPoint uses the missing
                ' Tag to tell it apart from attribute grips.
                Dim gripTemp As ISHGGripPoint = New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, , Me, pIsReadonly)
                gripTemp.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Round
                Document.GripPoints.Add(gripTemp, Name & "GROUP_INS" & "_" & CStr(0))
                For Each Attribute As ISHGAttribute In Me.Attributes
                    If Not Attribute.Invisible Then
                        ' Attribute grips sit at the insertion point plus the attribute's X and Y
                        ' offset, with no scale or rotation applied, and carry the attribute in
                        ' Tag.
                        Dim gripAtt As ISHGGripPoint = _
                            New ISHGGripPoint(New TORTERIOPoint(Attribute.X + Me.X, Attribute.Y + Me.Y), _
                                              Document, _
                                              , _
                                              Me, _
                                              pIsReadonly)
                        gripAtt.Tag = Attribute
                        gripAtt.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Triangle
                        Document.GripPoints.Add(gripAtt, Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0))
                    End If
                Next
            End If
            Document.Add2SelectedObject(Me, , MultiSelect)
            pSelected = True
            Document.NotifySelectionChangedSubscribers()

        End Sub

        '========================================================================================
        ' Purpose: Adds the GripPoint to the GripPoint Array
        '========================================================================================
        Public Sub DrawGripPoints()

            ' Brings the grips in line with ShowGripPoints. The insertion grip's key serves as the
            ' marker, so attribute grips are added only when that key is missing and removed only
            ' when it is present.
            If CBool(ShowGripPoints) Then
                If Not Document.GripPoints.ContainsKey(Name & "GROUP_INS" & "_" & CStr(0)) Then
                    Dim gripTemp As ISHGGripPoint = New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, , Me, pIsReadonly)
                    gripTemp.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Round
                    Document.GripPoints.Add(gripTemp, Name & "GROUP_INS" & "_" & CStr(0))
                    For Each Attribute As ISHGAttribute In Me.Attributes
                        If Not Attribute.Invisible Then
                            If Not Document.GripPoints.ContainsKey(Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0)) Then
                                Dim gripAtt As ISHGGripPoint = _
                                    New ISHGGripPoint(New TORTERIOPoint(Attribute.X + Me.X, Attribute.Y + Me.Y), _
                                                      Document, _
                                                      , _
                                                      Me, _
                                                      pIsReadonly)
                                gripAtt.Tag = Attribute
                                gripAtt.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Triangle
                                Document.GripPoints.Add(gripAtt, Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0))
                            End If
                        End If
                    Next
                End If
            Else

                If Document.GripPoints.ContainsKey(Name & "GROUP_INS" & "_" & CStr(0)) Then
                    Document.GripPoints.Remove(Name & "GROUP_INS" & "_" & CStr(0))
                    For Each Attribute As ISHGAttribute In Me.Attributes
                        If Not Attribute.Invisible Then
                            If Document.GripPoints.ContainsKey(Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0)) Then
                                Document.GripPoints.Remove(Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0))
                            End If
                        End If
                    Next
                End If
            End If
        End Sub

        '========================================================================================
        ' Purpose: Adds an object to the current object
        '========================================================================================
        Public Overrides Sub AddChild(ByVal Child As ISHGBase)

            ' Children are stored by name, with the name used as both key and value.
            If pChilds Is Nothing Then
                pChilds = New TORTERIOCollections.TORTERIOHashArrayList()
            End If
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()

        End Sub

        '========================================================================================
        ' Purpose: Removes an object from the current object
        '========================================================================================
        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)

            ' pChilds must already exist, which AddChild ensures.
            pChilds.Remove(Child.Name)
            SetAEInfo()

        End Sub

        '========================================================================================
        ' Purpose: Updates the conected Objects
        '========================================================================================
        Public Overrides Sub UpdateChilds()

        End Sub

        ' Interface implementation for saving/reloading the object
        '========================================================================================
        ' Purpose: Serialization Constructor for resolving SerialisationInfo
        '========================================================================================
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' The base is built with its parameterless constructor and then filled from the
            ' stream; the layer name and attribute links are restored later, in OnDeserialization.
            MyBase.New()
            SetObjectDataInternal(info, context)
        End Sub



        '========================================================================================
        ' Purpose: Interface implementation for returning SerialisationInfo
        '========================================================================================
        Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub

        '========================================================================================
        ' Purpose: Interface implementation to build object after deserialization
        '========================================================================================
        Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
            ' Runs once the whole graph has been read, so pLayer and the attributes are available.
            ' It refreshes LayerName, the attribute texts and the attribute parents, all between
            ' SuspendAE and ResumeAE.
            SuspendAE()
            If Not Me.pLayer Is Nothing Then
                Me.LayerName = Me.pLayer.Name
            End If
            RefreshAttributeValues()
            UpdateAttributeParents()
            ResumeAE()
        End Sub

        ' End of interface implementation for saving/reloading the object
        Public Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint

            ' The insertion snap is placed at BasePoint, but its distance is measured from this
            ' object's own point to the query point; each extent corner adds an INT snap with its
            ' own distance.
            Dim Dist As Double = TORTERIO.BeldeTo.Math.Math.GetDist2d(CType(Me, TORTERIOPoint), Point)
            Me.Document.SnapPoints.Add(New ISHGSnapPoint(Me.BasePoint, Dist, TORTERIODocuments.ISHGDocument.SnapModeEnum.GMN_INS, Me.Document, Me))
            If Not Me.Extends Is Nothing Then
                For Each tPoint As TORTERIOPoint In Me.Extends
                    Dist = TORTERIO.BeldeTo.Math.Math.GetDist2d(tPoint, Point)
                    Me.Document.SnapPoints.Add(New ISHGSnapPoint(tPoint, Dist, TORTERIODocuments.ISHGDocument.SnapModeEnum.INT, Me.Document, Me))
                Next
            End If
        End Sub

        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)

            ' The offset is only stored here; X and Y stay unchanged while Draw and Extends add
            ' it, until MoveEnd commits it.
            Me.pMoveDelta = Point
            Document.NotifySubscribers(New RectangleF, Nothing)

        End Sub

        Public Overrides Sub MoveEnd()

            ' A missing offset counts as 0; for example, X 100 with offset (5,-3) becomes 105 and
            ' Y drops by 3. BasePoint is rebuilt keeping its old Z and Rotation, and the offset is
            ' cleared last so later draws stop adding it.
            Me.X = Me.X + If(Me.pMoveDelta Is Nothing, 0, Me.pMoveDelta.X)
            Me.Y = Me.Y + If(Me.pMoveDelta Is Nothing, 0, Me.pMoveDelta.Y)
            Me.BasePoint = New TORTERIOPoint(X, Y, Me.BasePoint.Z, Me.BasePoint.Rotation)
            Me.pMoveDelta = Nothing

        End Sub

        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint

            ' A grip with no Tag is the insertion grip, so the instance jumps to the point and the
            ' visible attribute grips shift by the same amount; dragging from (100,50) to (110,55)
            ' moves each of them by (10,5). The attribute offsets are relative, so they stay as
            ' they are.
            If GripPoint.Tag Is Nothing Then

                Dim DelaX As Double = Point.X - Me.X
                Dim DelaY As Double = Point.Y - Me.Y

                Me.X = Point.X
                Me.Y = Point.Y
                Me.BasePoint = New TORTERIOPoint(X, Y, Me.BasePoint.Z, Me.BasePoint.Rotation)
                For Each Attribute As ISHGAttribute In Me.Attributes
                    If Not Attribute.Invisible Then
                        Dim gripKey As String = _
                            Me.Name & "__" & Attribute.Name & "_ATT_" & "GROUP_INS" & "_" & CStr(0)
                        If Document.GripPoints.ContainsKey(gripKey) Then
                            Dim gripattribute As ISHGGripPoint = _
                                CType(Document.GripPoints(gripKey), ISHGGripPoint)
                            gripattribute.X += DelaX
                            gripattribute.Y += DelaY
                        End If
                    End If
                Next


            ElseIf TypeOf (GripPoint.Tag) Is ISHGAttribute Then
                ' An attribute grip stores the point relative to the insertion; the point (130,60)
                ' with the insertion at (100,50) sets the offset to (30,10).
                Dim att As ISHGAttribute = CType(GripPoint.Tag, ISHGAttribute)
                att.X = Point.X - Me.X
                att.Y = Point.Y - Me.Y
            End If
        End Sub

        ''' <summary>
        ''' Called repeatedly during a rotation, each time with the whole angle since the start, in
        ''' degrees as the DegreeToRad call shows. The first call saves each text element's
        ''' position, and every call rotates that saved position about the local origin (0,0), so
        ''' steps do not add up. Each element's RotateDelta then gets the negated angle.
        ''' </summary>
        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
            If Not pInRotate Then
                pInRotate = True
                For Each sg As ISHGSingleText In Me.TextElements
                    sg.OrgBasePoint = New TORTERIOPoint(sg.X, sg.Y)
                Next
            End If
            pRotateDelta = radDegree
            ' The next Draw builds the transform at the new angle.
            Matrix = Nothing
            For Each sg As ISHGSingleText In Me.TextElements
                Dim tBase As TORTERIOPoint = _
                    TORTERIO.BeldeTo.Math.Math.RotateVector(New TORTERIOPoint(0, 0), sg.OrgBasePoint, TORTERIO.BeldeTo.Math.Math.DegreeToRad(radDegree))
                sg.X = tBase.X
                sg.Y = tBase.Y
                sg.RotateDelta(-pRotateDelta)

            Next
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
            ' On commit the preview angle is added to pRot, so 30 plus 15 gives 45; on abort the
            ' text elements go back to their saved positions.
            If Not abort Then
                pRot += pRotateDelta
            End If

            For Each sg As ISHGSingleText In Me.TextElements
                If abort AndAlso Not sg.OrgBasePoint Is Nothing Then
                    sg.X = sg.OrgBasePoint.X
                    sg.Y = sg.OrgBasePoint.Y
                End If
                sg.RotateEnd(abort)
            Next
            ' The preview state and Matrix are cleared in both cases, and pInRotate is reset so
            ' the next rotation captures fresh positions.
            pRotateDelta = 0
            Matrix = Nothing
            pInRotate = False
        End Sub

        Public Overrides Function Copy() As Object

            ' The new instance comes from Document.AddGroupInstance with an empty name. Scale,
            ' rotation, base point and a copy of every attribute are then carried over, and
            ' UpdateAttributeParents points the copied attributes at the new instance.
            Dim tGroupInst As ISHGGroupInstance = _
                Document.AddGroupInstance("", BlockName, BasePoint)
            tGroupInst.ScaleX = ScaleX
            tGroupInst.ScaleY = ScaleY
            ' Rotation is read through the getter, so a copy made during a rotation preview keeps
            ' the previewed angle as its stored angle.
            tGroupInst.Rotation = Rotation
            tGroupInst.BasePoint = BasePoint
            For Each tAttribute As ISHGAttribute In Attributes
                Dim tCopy As ISHGAttribute = CType(tAttribute.Copy, ISHGAttribute)
                tGroupInst.Attributes.Add(tCopy)
            Next
            CopyBase(tGroupInst)
            tGroupInst.UpdateAttributeParents()
            Return tGroupInst

        End Function

        '========================================================================================
        ' Purpose: Checks if Extends are false
        '========================================================================================
        Public Overloads Function ExtendError() As Boolean

            ' True only when the definition exists and both of its first two extent points have Z
            ' equal to 10; a missing definition, missing or short extents, or any exception give
            ' False. Draw, SelectMe, PointInObject and DrawSelectionBorder all stop when it is
            ' True.
            Dim results As Boolean = False

            Try
                If Document.GeomGroupDefinitions.ContainsKey(BlockName) Then
                    Dim tGeomDef As ISHGGroupDefinition = _
                        CType(Document.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)
                    If Not tGeomDef.Extents Is Nothing AndAlso tGeomDef.Extents.Length > 1 AndAlso tGeomDef.Extents(0).Z = 10 AndAlso tGeomDef.Extents(1).Z = 10 Then
                        results = True
                    End If
                End If
            Catch ex As Exception

            End Try
            Return results
        End Function

    End Class

End Namespace
