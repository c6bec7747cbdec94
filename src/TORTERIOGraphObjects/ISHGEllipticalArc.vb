' Draws and edits an elliptical arc stored as a centre, the two corners of its bounding box, and
' start, sweep and further angles in CAD units. Draw converts these points to a screen rectangle
' through the document's point transform. It folds the object matrix's rotation and mirroring into
' the angles and the Graphics transform, then calls DrawArc. Moving has two stages: MoveDelta only
' stores a delta that Draw adds, and MoveBy shifts every stored point. Selection adds grips under
' the object name plus ELLARC_0 to ELLARC_4, DeselectMe removes them by the same keys, and
' dragging any grip moves the whole arc.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TypeConverters

Namespace TORTERIOGraphObjects

#Region " Graph Object TORTERIOEllipticalArc"


    <Serializable()> _
    Public Class ISHGEllipticalArc
        Inherits ISHGBase

        Implements ISerializable
        Implements IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate
        ''' <summary>
        ''' Leaves the centre, the corners and the start and end points Nothing; GetBounds, SelectMe
        ''' and grip moves read the corners directly, so these must be set before those run.
        ''' </summary>
        Public Sub New()
            MyBase.New("", "Ellipse")

        End Sub

        Private pFilled As Boolean = False
#Region "======== Properties ========"

        ''' <summary>
        ''' Degrees, passed negated to Graphics.RotateAt in Draw, so a positive value turns the arc
        ''' counter-clockwise on the y-down screen; a mirroring matrix flips its sign there.
        ''' </summary>
        <DisplayName("Drehung der Ellipse"), Category("Geometrie")> Public Property EllipticalArcRotation As Double
            Get
                Return pRotation
            End Get
            Set(ByVal value As Double)
                pRotation = value
                Me.SetAEInfo()
            End Set
        End Property
        ''' <summary>
        ''' Rückgabe oder Bestimmung des Mittelpunktes
        ''' </summary>
        <DisplayName("Mittelpunkt"), Category("Geometrie")> Public Property Center As TORTERIOPoint
            Get
                Return pCenter
            End Get
            Set(ByVal value As TORTERIOPoint)
                ' Only the stored centre changes; the corners and the base X and Y that the
                ' constructor took from the centre stay as they were.
                Me.SetAEInfo()
                pCenter = value
            End Set
        End Property
        ''' <summary>
        ''' Rückgabe oder Bestimmung des Startwinkels
        ''' </summary>
        <DisplayName("Startwinkel"), Category("Geometrie")> Public Property StartAngle As Double
            Get
                Return pStartAngle
            End Get
            Set(ByVal value As Double)
                ' Degrees; Draw passes it negated to DrawArc, whose angles run clockwise, so the
                ' arc starts counter-clockwise from the positive x axis on screen.
                Me.SetAEInfo()
                pStartAngle = value
            End Set
        End Property
        ''' <summary>
        ''' Rückgabe oder Bestimmung des Endwinkels
        ''' </summary>
        <DisplayName("Endwinkel"), Category("Geometrie")> Public Property EndAngle As Double
            Get
                Return pEndAngle
            End Get
            Set(ByVal value As Double)
                ' Draw reads the end angle only when a non-identity object matrix is set, to
                ' recompute the sweep from the gap between start and end.
                Me.SetAEInfo()
                pEndAngle = value
            End Set
        End Property
        ''' <summary>
        ''' Rückgabe oder Bestimmung des verwendeten Winkels
        ''' </summary>
        <DisplayName("Winkel länge"), Category("Geometrie")> Public Property SweepAngle As Double
            Get
                Return pSweepAngle
            End Get
            Set(ByVal value As Double)
                ' Used as given when no object matrix is set; with a matrix, Draw replaces it with
                ' the difference between end and start angle.
                Me.SetAEInfo()
                pSweepAngle = value
            End Set
        End Property

        <DisplayName("Hauptwinkel"), Category("Geometrie")> Public Property MainAngle() As Double
            Get
                Return pMainAngle
            End Get
            Set(ByVal value As Double)
                ' Draw uses only MinorAngle minus MainAngle, rounded to a whole number, and only
                ' when an object matrix is set.
                Me.SetAEInfo()
                pMainAngle = value
            End Set
        End Property

        <DisplayName("Nebenwinkel"), Category("Geometrie")> Public Property MinorAngle() As Double
            Get
                Return pMinorAngle
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pMinorAngle = value
            End Set
        End Property
        ''' <summary>
        ''' Abfrage oder Bestimmung ob der Kreis gefüllt ist oder nicht
        ''' </summary>
        <DisplayName("Gefüllt"), Category("Kreisinfo"), TypeConverter(GetType(Global.TORTERIO.TypeConverters.BooleanConverter))> Public Property Filled As Boolean
            Get
                Return pFilled
            End Get
            Set(ByVal value As Boolean)
                Me.SetAEInfo()
                pFilled = value
                ' Unlike the other setters, which only call SetAEInfo, this one requests a redraw
                ' from the document at once.
                Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Prop Filled Set"))
            End Set
        End Property

        <DisplayName("StartPunkt"), Category("Geometrie")> Public Property StartPoint() As TORTERIOPoint
            Get
                Return pStartPoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                Me.SetAEInfo()
                ' The parameterised constructor does not set the start and end points, so they
                ' stay Nothing until assigned; MoveBy keeps Nothing as Nothing and Draw does not
                ' read them.
                pStartPoint = value
            End Set
        End Property

        <DisplayName("EndPunkt"), Category("Geometrie")> Public Property EndPoint() As TORTERIOPoint
            Get
                Return pEndPoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                Me.SetAEInfo()
                pEndPoint = value
            End Set
        End Property

        <Browsable(False)> _
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.EllipticalArc
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The centre is also the base position, the only snap point and the only point
        ''' AreaIntersects tests; nothing keeps it midway between the corners.
        ''' </summary>
        Private pCenter As TORTERIOPoint
        Private pStartAngle As Double
        Private pEndAngle As Double
        Private pMainAngle As Double
        Private pMinorAngle As Double
        Private pSweepAngle As Double
        Private pRotation As Double = 0
        ''' <summary>
        ''' Linke obere Ecke
        ''' </summary>
        Private pTopLeft As TORTERIOPoint
        ''' <summary>Untere rechte Ecke</summary>
        Private pBottomRight As TORTERIOPoint
        Private pStartPoint As TORTERIOPoint
        Private pEndPoint As TORTERIOPoint
        ''' <summary>
        ''' Screen-space rectangle rebuilt on every Draw call and normalised there to non-negative
        ''' width and height.
        ''' </summary>
        Private pRectangle As RectangleF = New RectangleF()
        ''' <summary>
        ''' The corners need not be ordered, because GetBounds and Draw normalise them; EndAngle,
        ''' MainAngle, MinorAngle and the rotation keep their default of 0.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal TopLeft As TORTERIOPoint, ByVal BottomRight As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double)
            MyBase.New(Name, "Ellipse")
            MyBase.X = Center.X
            MyBase.Y = Center.Y
            pCenter = Center
            pTopLeft = TopLeft
            pBottomRight = BottomRight
            pStartAngle = StartAngle
            pSweepAngle = SweepAngle
        End Sub
        Public Overrides Sub Draw(ByVal g As Graphics)
            Dim screenTopLeft As PointF
            Dim screenBottomRight As PointF
            Try
                ' Wenn wir Plotable sind darf es uns jetzt erwischen
                If MyBase.LayerPlotable Then

                    ' While moving, the arc is drawn at the held delta.
                    Dim moveX As Double = If(pMoveDelta Is Nothing, 0, pMoveDelta.X)
                    Dim moveY As Double = If(pMoveDelta Is Nothing, 0, pMoveDelta.Y)
                    Dim topLeft As TORTERIOPoint = Shifted(pTopLeft, moveX, moveY)
                    Dim bottomRight As TORTERIOPoint = Shifted(pBottomRight, moveX, moveY)
                    Dim centerPoint As TORTERIOPoint = Shifted(pCenter, moveX, moveY)
                    Dim arcRotation As Double = Me.EllipticalArcRotation
                    Dim arcStartAngle As Double = pStartAngle
                    Dim arcEndAngle As Double = pEndAngle
                    Dim sweepAngleX As Double = pSweepAngle
                    ' CInt rounds to a whole number so the later test can match -90 or 270
                    ' exactly; for example, MainAngle 90 and MinorAngle 0 give -90.
                    Dim minorAngleOffset = CInt(pMinorAngle - pMainAngle)

                    ' Stays 0 unless a non-identity matrix is set, and in that case the first
                    ' RotateAt below is skipped.
                    Dim rotateAngle = 0
                    Dim m3 As Matrix3 = MyBase.Matrix
                    If m3 IsNot Nothing AndAlso Not m3.IsIdentity Then

                        ' CType rounds the matrix rotation to whole degrees; it is applied later
                        ' by RotateAt around the screen position of the matrix offset.
                        rotateAngle = CType(m3.RotateAngle, Integer)

                        ' The rebuilt matrix keeps only offsets and scales, with 0 as its last
                        ' argument, while the rotation goes to the Graphics transform below.
                        m3 = New Matrix3(m3.OffsetX, m3.OffsetY, m3.ScaleX, m3.ScaleY, 0)

                        topLeft = m3.ConvertPoint(pTopLeft)
                        bottomRight = m3.ConvertPoint(pBottomRight)
                        centerPoint = m3.ConvertPoint(pCenter)
                        ' The sweep becomes the absolute difference; for example, start 30 and end
                        ' 120 give 90, and so do start 120 and end 30.
                        If arcStartAngle > arcEndAngle Then
                            sweepAngleX = arcStartAngle - arcEndAngle
                        Else
                            sweepAngleX = arcEndAngle - arcStartAngle
                        End If

                        ' When the minor axis lies 90 degrees behind the main one (offset -90 or
                        ' 270), the start moves on by 270 degrees; for example, 10 becomes 280.
                        If minorAngleOffset = -90 OrElse minorAngleOffset = 270 Then
                            arcStartAngle += 270
                        End If

                        ' Mirroring in X reflects the start about the vertical axis, so 30 becomes
                        ' 150, and reverses the direction of sweep and rotation.
                        If m3.ScaleX < 0 Then
                            arcRotation *= -1
                            arcStartAngle = 90 - arcStartAngle + 90
                            sweepAngleX *= -1
                        End If
                        ' Mirroring in Y reflects the start about the horizontal axis, so 30
                        ' becomes 330. With both scales negative, the rotation and sweep signs
                        ' flip back and 30 ends as 210.
                        If m3.ScaleY < 0 Then
                            arcRotation *= -1
                            arcStartAngle = 90 - arcStartAngle + 270
                            sweepAngleX *= -1
                        End If

                    End If

                    ' Screen position of the centre, used as the pivot when RotateAt applies
                    ' EllipticalArcRotation.
                    Dim screenCenter = Document.TransformPoint(centerPoint)

                    If Not pFixedScreen Then
                        screenTopLeft = pDocument.TransformPoint(topLeft)
                        screenBottomRight = pDocument.TransformPoint(bottomRight)
                    Else
                        ' A fixed-screen arc keeps its centre on the screen point recorded when
                        ' FixedScreen was set; its corners keep their screen offsets from it.
                        Dim tShift As New SizeF(CSng(pScreenPoint.X) - screenCenter.X, CSng(pScreenPoint.Y) - screenCenter.Y)
                        screenTopLeft = PointF.Add(pDocument.TransformPoint(topLeft), tShift)
                        screenBottomRight = PointF.Add(pDocument.TransformPoint(bottomRight), tShift)
                        screenCenter = PointF.Add(screenCenter, tShift)
                    End If


                    ' Built from screen corners, so a document transform that flips y can make the
                    ' height negative; the checks below handle that.
                    pRectangle = RectangleF.FromLTRB(screenTopLeft.X, screenTopLeft.Y, screenBottomRight.X, screenBottomRight.Y)

                    ' Bounding Rectangle der Ellipse generieren, zu zeichnen gehen ~

                    Dim oldTransform = g.Transform.Clone
                    Dim ioDeltaTransform As System.Drawing.Drawing2D.Matrix = g.Transform.Clone
                    Try
                        Try

                            ' Normalises to a positive size over the same area; for example, Y 200
                            ' with height -50 becomes Y 150 with height 50.
                            If pRectangle.Height < 0 Then
                                pRectangle.Height = System.Math.Abs(pRectangle.Height)
                                pRectangle.Y -= pRectangle.Height
                            End If
                            If pRectangle.Width < 0 Then
                                pRectangle.Width = System.Math.Abs(pRectangle.Width)
                                pRectangle.X -= pRectangle.Width
                            End If
                            ' The matrix rotation is applied around the screen point of the matrix
                            ' offset, and the arc's own rotation around its centre; both are
                            ' negated for the y-down screen.
                            If rotateAngle <> 0 Then ioDeltaTransform.RotateAt(-rotateAngle, pDocument.TransformPoint(New TORTERIOPoint(m3.OffsetX, m3.OffsetY)))

                            ioDeltaTransform.RotateAt(-arcRotation, screenCenter)

                            ' From here the Graphics draws in the rotated frame. DrawArc below
                            ' takes its pen from the document's brush manager for this object and
                            ' gets negated angles, because GDI+ measures them clockwise.
                            g.Transform = ioDeltaTransform

                            ' Wir stellen einen Kreisbogen dar
                            g.DrawArc(Document.BrushManager.GetPenForElement(Me), pRectangle, -arcStartAngle, -sweepAngleX)

                        Catch ex As Exception

                        End Try
                    Finally
                        ' The caller's transform is put back even when drawing throws, so objects
                        ' drawn later are not rotated; both clones are disposed after that.
                        g.ResetTransform()
                        g.Transform = oldTransform
                        oldTransform.Dispose()
                        ioDeltaTransform.Dispose()
                    End Try


                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Gibt das umschließene Rechteck zurück
        ''' </summary>

        Public Overrides Function GetBounds() As RectangleF
            ' The box between the two corners in CAD units.
            Return RectangleF.FromLTRB(CSng(System.Math.Min(pTopLeft.X, pBottomRight.X)), CSng(System.Math.Min(pTopLeft.Y, pBottomRight.Y)), CSng(System.Math.Max(pTopLeft.X, pBottomRight.X)), CSng(System.Math.Max(pTopLeft.Y, pBottomRight.Y)))

        End Function


        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            ' The incoming point is treated as a screen point and converted to CAD before the
            ' distance is measured.
            Dim pointCAD As TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
            ' The distance from the centre is compared with the width of the box between the two
            ' corners, both in CAD units. Any point within that distance counts as inside.
            If Math.Math.GetDist2d(Me, pointCAD) > System.Math.Abs(pBottomRight.X - pTopLeft.X) Then
                ' Der Punkt liegt auf alle Fälle außerhalb des Bereichs
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' No part of the outline is reported as hit; every point gives -1.
        ''' </summary>
        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
            Return -1
        End Function
        ''' <summary>
        ''' Only the centre is tested, and only a PointInArea result of 1 counts, so an area that
        ''' covers part of the arc but not its centre does not intersect.
        ''' </summary>
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return Math.Math.PointInArea(pCenter, area) = 1
        End Function

        ''' <summary>
        ''' Removes all five keys that SelectMe may create, whichever branch created them, then
        ''' drops the object from the selection and notifies.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Document.GripPoints.Remove(Me.Name & "ELLARC_0")
            Document.GripPoints.Remove(Me.Name & "ELLARC_1")
            Document.GripPoints.Remove(Me.Name & "ELLARC_2")
            Document.GripPoints.Remove(Me.Name & "ELLARC_3")
            Document.GripPoints.Remove(Me.Name & "ELLARC_4")
            Document.SelectedObjects.Remove(Me.Name)
            MyBase.pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)

            ' Does nothing when the name is already selected, so grips are never added twice under
            ' the same keys.
            If Not Document.SelectedObjects.ContainsKey(Me.Name) Then
                If ShowGripPoints Then
                    ' A fixed-screen arc gets only one grip, at its stored screen point, and that
                    ' grip is marked FixedScreen as well.
                    If pFixedScreen Then
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Me.Name & "ELLARC_" & CStr(0))
                        CType(Document.GripPoints.Item(Me.Name & "ELLARC_" & CStr(0)), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        ' The centre grip has index -1 and the corners have 1 to 4.
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pCenter.X, pCenter.Y, 0), Document, -1, Me, pIsReadonly), Me.Name & "ELLARC_" & CStr(0))
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pTopLeft.X, pTopLeft.Y), Document, 1, Me, pIsReadonly), Me.Name & "ELLARC_" & CStr(1))
                        ' Grips 2 and 3 are the remaining box corners, taken from GripLocation so
                        ' that MoveGripPoint computes the same positions.
                        Document.GripPoints.Add(New ISHGGripPoint(GripLocation(2), Document, 2, Me, pIsReadonly), Me.Name & "ELLARC_" & CStr(2))
                        Document.GripPoints.Add(New ISHGGripPoint(GripLocation(3), Document, 3, Me, pIsReadonly), Me.Name & "ELLARC_" & CStr(3))
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pBottomRight.X, pBottomRight.Y), Document, 4, Me, pIsReadonly), Me.Name & "ELLARC_" & CStr(4))
                    End If
                End If
                Document.Add2SelectedObject(Me, False, MultiSelect)
                MyBase.pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If

        End Sub

        ''' <summary>
        ''' Children are held by name, with the name as both key and value.
        ''' </summary>
        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub
        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub
        ''' <summary>
        ''' Serialization
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' The base is built parameterless and then filled from the stream by
            ' SetObjectDataInternal.
            MyBase.New
            Me.SetObjectDataInternal(info, context)
        End Sub
        Public Overridable Sub GetObjectData( _
            ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext) _
            Implements System.Runtime.Serialization.ISerializable.GetObjectData

            MyBase.GetObjectDataInternal(info, context)

        End Sub

        Public Overridable Sub OnDeserialization( _
            ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization

            ' Runs after the whole object graph is read and restores LayerName from the
            ' deserialised layer object.
            If MyBase.pLayer IsNot Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub

        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
            ' A move is only held as a delta and drawn; MoveEnd moves the geometry by it.
            Me.pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' After the base moves, every stored point shifts by the same offset; points that are
        ''' Nothing stay Nothing through Shifted.
        ''' </summary>
        Protected Overrides Sub MoveBy(ByVal dx As Double, ByVal dy As Double)
            MyBase.MoveBy(dx, dy)
            pCenter = Shifted(pCenter, dx, dy)
            pTopLeft = Shifted(pTopLeft, dx, dy)
            pBottomRight = Shifted(pBottomRight, dx, dy)
            pStartPoint = Shifted(pStartPoint, dx, dy)
            pEndPoint = Shifted(pEndPoint, dx, dy)
        End Sub

        ''' <summary>
        ''' Builds a new point instead of changing p, keeps Z, and passes Nothing through.
        ''' </summary>
        Private Shared Function Shifted(ByVal p As TORTERIOPoint, ByVal dx As Double, ByVal dy As Double) As TORTERIOPoint
            If p Is Nothing Then Return Nothing
            Return New TORTERIOPoint(p.X + dx, p.Y + dy, p.Z)
        End Function

        ''' <summary>The CAD point of a grip: -1 the centre, 1 to 4 the corners of the box.</summary>
        Private Function GripLocation(ByVal index As Integer) As TORTERIOPoint
            ' Both -1 and 0 fall to Case Else and give the centre.
            Select Case index
                Case 1 : Return pTopLeft
                Case 2 : Return New TORTERIOPoint(pBottomRight.X, pTopLeft.Y)
                Case 3 : Return New TORTERIOPoint(pTopLeft.X, pBottomRight.Y)
                Case 4 : Return pBottomRight
                Case Else : Return pCenter
            End Select
        End Function

        ''' <summary>
        ''' Interactive rotation has no effect here; the arc turns only through
        ''' EllipticalArcRotation and the object matrix.
        ''' </summary>
        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
        End Sub

        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            ' The arc is moved by the grip's offset, and its other grips go with it.
            Dim tFrom As TORTERIOPoint = GripLocation(GripPoint.Index)
            ' For example, grip 4 at (10, -5) dropped at (12, -4) moves the whole arc by (2, 1).
            MoveBy(Point.X - tFrom.X, Point.Y - tFrom.Y)
            ' Every grip belonging to this object is then placed again from the moved geometry, so
            ' the grips stay on the centre and corners.
            For Each tGrip As ISHGGripPoint In Document.GripPoints
                If tGrip.BaseObject Is Me Then
                    Dim tAt As TORTERIOPoint = GripLocation(tGrip.Index)
                    tGrip.X = tAt.X
                    tGrip.Y = tAt.Y
                End If
            Next
        End Sub

        Public Overrides Function Copy() As Object
            ' The copy is created through the document under a CopyName name and then given the
            ' values the constructor does not take; each setter also calls SetAEInfo on the copy.
            Dim result = Document.AddEllipticalArc(CopyName(Me.Name, 0), Me.Center, pTopLeft, pBottomRight, StartAngle, SweepAngle)
            result.Filled = Filled
            result.EllipticalArcRotation = EllipticalArcRotation
            result.EndAngle = EndAngle
            result.MainAngle = MainAngle
            result.MinorAngle = MinorAngle
            result.StartPoint = StartPoint
            result.EndPoint = EndPoint
            CopyBase(result)
            Return result
        End Function
        ''' <summary>
        ''' Offers only the centre as a snap point, weighted by the distance between this object and
        ''' the query point.
        ''' </summary>
        Public Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Document.SnapPoints.Add(New ISHGSnapPoint(pCenter, Math.Math.GetDist2d(Me, Point), ISHGDocument.SnapModeEnum.GMN_INS, Document, Me))
        End Sub
    End Class

#End Region

End Namespace
