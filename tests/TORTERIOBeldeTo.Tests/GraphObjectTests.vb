Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.BeldeTo.TORTERIOIfc
Imports TORTERIO.TORTERIOCollections

''' <summary>The host's data behind a block instance, as RefreshAttributeValues reads it.</summary>
Public Class ThemeData
    ''' <summary>
    ''' RefreshAttributeValues looks up each attribute by its AcadTag in this dictionary, so the
    ''' test stores its value under "TAG", the tag given in AddBlockInstance.
    ''' </summary>
    Public Property ThemeFieldValColl As TORTERIOStringDictonary
End Class

''' <summary>
''' Each test builds a fresh document and works on block instances, elliptical arcs, script icons,
''' an IFC element and a serialized reference image. Positions given to helpers and asserts are CAD
''' coordinates. MouseMove takes the screen point from TransformPoint, while MouseClick takes the
''' CAD point.
''' </summary>
Public Class GraphObjectTests

    ''' <summary>A 10 x 5 rectangle with a label, and an instance at (50, 50) with attribute TAG.</summary>
    Private Shared Function AddBlockInstance(ByVal doc As ISHGDocument) As ISHGGroupInstance
        ' The definition has to exist before AddGroupInstance refers to it by the name "Block".
        Dim tDef As ISHGGroupDefinition = doc.AddGroupDefiniton("Block")
        tDef.GeometryDefinitions.Add(New ISHGPolyLine("R", New TORTERIOPoint() {New TORTERIOPoint(0, 0), New TORTERIOPoint(10, 0), New TORTERIOPoint(10, 5), New TORTERIOPoint(0, 5)}, True))
        Dim tLabel As New ISHGSingleText("T", New TORTERIOPoint(1, 1), "Label")
        tLabel.CadHeight = 2
        tDef.TextElementDefinitions.Add(tLabel)
        Dim tInstance As ISHGGroupInstance = doc.AddGroupInstance("I", "Block", New TORTERIOPoint(50, 50))
        ' The attribute sits at (8, 2) relative to the insertion point, so it appears at (58, 52)
        ' for the instance at (50, 50).
        Dim tAttribute As New ISHGAttribute("A", New TORTERIOPoint(8, 2), "old")
        tAttribute.AcadTag = "TAG"
        tAttribute.CadHeight = 2
        tInstance.Attributes.Add(tAttribute)
        Return tInstance
    End Function

    <Fact>
    Public Sub BlockInstancesAreDrawnThroughTheirMatrix()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tFirst As ISHGGroupInstance = AddBlockInstance(tDoc)
        Dim tSecond As ISHGGroupInstance = tDoc.AddGroupInstance("J", "Block", New TORTERIOPoint(120, 80))
        tSecond.Rotation = 90
        tDoc.DrawText = True
        Dim tBitmap As Bitmap = Render(tDoc)
        ' The first instance covers (50, 50)-(60, 55), and (55, 50) lies on its bottom edge.
        Assert.True(InkAt(tBitmap, tDoc, 55, 50))
        ' Turned 90 degrees about (120, 80), the corners (10, 0), (10, 5) and (0, 5) land at (120,
        ' 90), (115, 90) and (115, 80). (120, 85) is on the turned bottom edge, and (125, 80),
        ' where that edge ran before turning, stays blank.
        Assert.True(InkAt(tBitmap, tDoc, 120, 85))
        Assert.False(InkAt(tBitmap, tDoc, 125, 80))
        Dim tExtends() As TORTERIOPoint = tSecond.Extends()
        ' Extent 2 is the turned corner (10, 5), which now stands at (120 - 5, 80 + 10).
        Assert.Equal(115, tExtends(2).X, 6)
        Assert.Equal(90, tExtends(2).Y, 6)
        Assert.False(tFirst.ExtendError())
    End Sub

    <Fact>
    Public Sub TurnedBlockTurnsItsCirclesAndArcs()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tDef As ISHGGroupDefinition = tDoc.AddGroupDefiniton("Round")
        tDef.GeometryDefinitions.Add(New ISHGCircle("C", New TORTERIOPoint(10, 0), 4))
        tDef.GeometryDefinitions.Add(New ISHGArc("A", New TORTERIOPoint(0, 0), 0, 90, 4))
        tDoc.AddGroupInstance("I", "Round", New TORTERIOPoint(50, 50)).Rotation = 45
        Dim tBitmap As Bitmap = Render(tDoc)
        ' The circle's centre turns to (57.07, 57.07); its top stays 4 above it.
        Assert.True(InkAt(tBitmap, tDoc, 57.07, 61.07))
        ' The quarter arc now runs from 45 to 135 degrees.
        Assert.True(InkAt(tBitmap, tDoc, 50, 54))
        ' (54, 50) is where the arc began at 0 degrees with radius 4, so it must now be blank.
        Assert.False(InkAt(tBitmap, tDoc, 54, 50))
    End Sub

    <Fact>
    Public Sub BlockInstanceIsHitSelectedWithGripsAndMovedByThem()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tInstance As ISHGGroupInstance = AddBlockInstance(tDoc)
        ' (55, 52) lies inside the 10 x 5 rectangle placed at (50, 50).
        ClickAt(tDoc, 55, 52)
        Assert.True(tInstance.Selected)
        ' The instance shows one grip for its insertion point and one for its attribute.
        Assert.Equal(2, tDoc.GripPoints.Count)
        ' The base grip moves the instance, and the attribute grip with it.
        ClickAt(tDoc, 50, 50)
        ' The grip follows the mouse, and the click at the same spot drops it there.
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(60, 55)), LeftButton(), Nothing)
        tDoc.MouseClick(New TORTERIOPoint(60, 55), LeftButton(), False)
        AssertNear(60, tInstance.X)
        ' The attribute grip keeps its offset of 8: 60 + 8 = 68.
        AssertNear(68, CType(tDoc.GripPoints(1), ISHGGripPoint).X)
        ' The attribute grip moves only the attribute, which keeps an offset.
        ClickAt(tDoc, 68, 57)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(75, 60)), LeftButton(), Nothing)
        tDoc.MouseClick(New TORTERIOPoint(75, 60), LeftButton(), False)
        AssertNear(60, tInstance.X)
        ' The attribute's X is relative to the instance: 75 - 60 = 15.
        AssertNear(15, CType(tInstance.Attributes(0), ISHGAttribute).X)
    End Sub

    <Fact>
    Public Sub BlockWithoutGeometryIsFlaggedAndLeftOut()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddGroupDefiniton("Empty")
        Dim tInstance As ISHGGroupInstance = tDoc.AddGroupInstance("I", "Empty", New TORTERIOPoint(50, 50))
        ' A definition with no geometry gives the instance no extent, which is reported as an
        ' error.
        Assert.True(tInstance.ExtendError())
        tInstance.SelectMe()
        Assert.False(tInstance.Selected)
        ' The hit test misses even at the insertion point itself.
        Assert.False(tInstance.PointInObject(TORTERIOPoint.FromPointF(tDoc.TransformPoint(New TORTERIOPoint(50, 50)))))
    End Sub

    <Fact>
    Public Sub AttributesTakeTheirValuesFromTheAttachedData()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tInstance As ISHGGroupInstance = AddBlockInstance(tDoc)
        Dim tValues As New TORTERIOStringDictonary()
        tValues("TAG") = "new"
        tInstance.AttachedObjects = New ThemeData() With {.ThemeFieldValColl = tValues}
        ' The attribute keeps "old" until RefreshAttributeValues is called after the data is
        ' attached.
        tInstance.RefreshAttributeValues()
        Assert.Equal("new", CType(tInstance.Attributes(0), ISHGAttribute).Text)
    End Sub

    <Fact>
    Public Sub BlockCopyGetsItsOwnAttributesAndSnapPoints()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tInstance As ISHGGroupInstance = AddBlockInstance(tDoc)
        Dim tCopy As ISHGGroupInstance = CType(tInstance.Copy(), ISHGGroupInstance)
        ' The copy gets a different name, its own attribute object, and that attribute points back
        ' to the copy as its parent.
        Assert.NotEqual(tInstance.Name, tCopy.Name)
        Assert.NotSame(tInstance.Attributes(0), tCopy.Attributes(0))
        Assert.Same(tCopy, CType(tCopy.Attributes(0), ISHGAttribute).Parent)
        Assert.Equal(2, tDoc.GraphObjects.Count)

        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PolyLine)
        ' Snap points are collected for the running command once the mouse moves.
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(0, 0)), LeftButton(), Nothing)
        ' Each instance offers its insertion point and its four corners.
        Assert.Equal(10, tDoc.SnapPoints.Count)
    End Sub

    <Fact>
    Public Sub RotateDialogPreviewsAndCancelPutsBack()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tInstance As ISHGGroupInstance = AddBlockInstance(tDoc)
        ClickAt(tDoc, 55, 52)
        ' Grip 0 is the instance's base grip at (50, 50), so the rotation turns about that point.
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Rotate, New Object() {tDoc.GripPoints(0)})
        ' The Rotate command opens the rotate dialog and adds a helper object named "AnglePoly".
        Dim tForm As Form = Application.OpenForms.OfType(Of FRotateGraphObject)().Single()
        Assert.True(tDoc.GraphObjects.ContainsKey("AnglePoly"))
        Dim tAngleInput As NumericUpDown = tForm.Controls.OfType(Of NumericUpDown)().Single()
        tAngleInput.Value = 45
        Render(tDoc)
        ' The angle is set to 45 and drawn first, so the next Render shows whether the preview
        ' turns from the original pose or adds up the angles.
        tAngleInput.Value = 90
        ' The preview draws the block at the second angle: its bottom edge now points up.
        Dim tBitmap As Bitmap = Render(tDoc)
        ' At 90 degrees the bottom edge runs from (50, 50) up to (50, 60), and (50, 58) lies on
        ' it.
        Assert.True(InkAt(tBitmap, tDoc, 50, 58))
        ' At 45 degrees the point 8 along the bottom edge would stand at (55.66, 55.66), so ink
        ' there would mean the 45-degree preview was still showing.
        Assert.False(InkAt(tBitmap, tDoc, 55.66, 55.66))
        ' The instance already carries the preview angle while the dialog is open.
        Assert.Equal(90, tInstance.Rotation)
        ' "Abbrechen" is the dialog's cancel button. It restores the angle, removes the helper
        ' object, ends the command and closes the form.
        tForm.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Abbrechen").PerformClick()
        Assert.Equal(0, tInstance.Rotation)
        Assert.False(tDoc.GraphObjects.ContainsKey("AnglePoly"))
        Assert.False(tDoc.CMDActive)
        Assert.Empty(Application.OpenForms.OfType(Of FRotateGraphObject)())
        ' The next command draws its own object, and its Abort removes only that.
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PolyLine)
        ClickAt(tDoc, 10, 10)
        ClickAt(tDoc, 30, 10)
        Assert.Equal(2, tDoc.GraphObjects.Count)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        Assert.Same(tInstance, tDoc.GraphObjects.Cast(Of ISHGBase)().Single())
    End Sub

    <Fact>
    Public Sub RotateFollowsTheMouseInAngleStepsAndAClickCommits()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tInstance As ISHGGroupInstance = AddBlockInstance(tDoc)
        ClickAt(tDoc, 55, 52)
        ' AngleSnap15 rounds the rotation angle to steps of 15 degrees.
        tDoc.SnapMode = ISHGDocument.SnapModeEnum.AngleSnap15
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Rotate, New Object() {tDoc.GripPoints(0)})
        ' An attribute added once the texts are gathered turns with the others: at half the first
        ' one's place, it stays there.
        Dim tHalf As New ISHGAttribute("H", New TORTERIOPoint(4, 1), "half")
        tInstance.Attributes.Add(tHalf)
        ' 37 degrees from the grip snaps to 30.
        Dim tAngle As Double = 37 * System.Math.PI / 180
        ' The pointer stands 20 units from the grip at (50, 50), in the direction of 37 degrees.
        Dim tAt As New TORTERIOPoint(50 + 20 * System.Math.Cos(tAngle), 50 + 20 * System.Math.Sin(tAngle))
        tDoc.MouseMove(tDoc.TransformPoint(tAt), LeftButton(), Nothing)
        ' The click commits the snapped angle and ends the command without leaving the helper
        ' object behind.
        tDoc.MouseClick(tAt, LeftButton(), False)
        Assert.Equal(30, tInstance.Rotation)
        Dim tFirst As ISHGAttribute = CType(tInstance.Attributes(0), ISHGAttribute)
        AssertNear(tFirst.X / 2, tHalf.X)
        AssertNear(tFirst.Y / 2, tHalf.Y)
        Assert.False(tDoc.GraphObjects.ContainsKey("AnglePoly"))
        Assert.False(tDoc.CMDActive)
    End Sub

    <Fact>
    Public Sub EllipticalArcIsDrawnHitSelectedMovedAndCopied()
        Dim tDoc As ISHGDocument = NewDocument()
        ' The arc is centred at (100, 75) in a box with corners (80, 85) and (120, 65), and it
        ' sweeps from 0 to 180 degrees.
        Dim tArc As ISHGEllipticalArc = tDoc.AddEllipticalArc("E", New TORTERIOPoint(100, 75), New TORTERIOPoint(80, 85), New TORTERIOPoint(120, 65), 0, 180)
        ' Hit test and bounds are in CAD units, before the first Draw too.
        Assert.True(tArc.PointInObject(TORTERIOPoint.FromPointF(tDoc.TransformPoint(New TORTERIOPoint(100, 85)))))
        ' The bounds are the CAD box: x 80 to 120 and y 65 to 85, so 40 wide and 20 high.
        Assert.Equal(New RectangleF(80, 65, 40, 20), tArc.GetBounds())
        Dim tBitmap As Bitmap = Render(tDoc)
        ' The half from 0 to 180 degrees passes the box's top at (100, 85) and leaves its bottom
        ' at (100, 65) blank.
        Assert.True(InkAt(tBitmap, tDoc, 100, 85))
        Assert.False(InkAt(tBitmap, tDoc, 100, 65))
        Assert.False(tArc.PointInObject(TORTERIOPoint.FromPointF(tDoc.TransformPoint(New TORTERIOPoint(140, 20)))))

        ' Grips 2 and 3 are the other corners of the CAD box.
        ClickAt(tDoc, 100, 85)
        Dim tGrips = tDoc.GripPoints.Cast(Of ISHGGripPoint)().ToDictionary(Function(g) g.Index)
        Assert.Equal(New Double() {120, 85, 80, 65}, {tGrips(2).X, tGrips(2).Y, tGrips(3).X, tGrips(3).Y})

        ' Move: drawn at the delta while moving, dropped 20 up.
        DragSelection(tDoc, ISHGDocument.DrawCommands.Move, New TORTERIOPoint(100, 85), New TORTERIOPoint(100, 105))
        ' While the move runs, the right end (120, 75) is drawn 20 higher, at (120, 95).
        Assert.True(InkAt(Render(tDoc), tDoc, 120, 95))
        tDoc.MouseClick(New TORTERIOPoint(100, 105), LeftButton(), False)
        ' Centre and Y both move from 75 to 95, and dropping the arc clears its grips.
        AssertNear(95, tArc.Center.Y)
        AssertNear(95, tArc.Y)
        Assert.Empty(tDoc.GripPoints)

        ' Copy: the copy lands 40 down under a new name with the same angles and end points, the
        ' original stays.
        tArc.EndAngle = 180
        tArc.MainAngle = 10
        tArc.MinorAngle = 100
        tArc.StartPoint = New TORTERIOPoint(120, 95)
        tArc.EndPoint = New TORTERIOPoint(80, 95)
        ClickAt(tDoc, 100, 105)
        ' Dragging from 105 to 65 puts the copy 40 lower.
        DragSelection(tDoc, ISHGDocument.DrawCommands.Copy, New TORTERIOPoint(100, 105), New TORTERIOPoint(100, 65))
        tDoc.MouseClick(New TORTERIOPoint(100, 65), LeftButton(), False)
        ' The copy is named after the original with "_1" appended.
        Dim tCopy As ISHGEllipticalArc = CType(tDoc.GraphObjects("E_1"), ISHGEllipticalArc)
        AssertNear(95, tArc.Center.Y)
        AssertNear(tArc.Center.Y - 40, tCopy.Center.Y)
        Assert.Equal(180, tCopy.SweepAngle)
        Assert.Equal(New Double() {180, 10, 100}, {tCopy.EndAngle, tCopy.MainAngle, tCopy.MinorAngle})
        ' The start point (120, 95) moves 40 down to y 55, and the end point keeps x 80.
        AssertNear(55, tCopy.StartPoint.Y)
        AssertNear(80, tCopy.EndPoint.X)

        ' A rectangle around the original's centre selects it alone. Dragging its grip 4 by
        ' (10, 0) moves the arc and its other grips.
        tDoc.MouseSelectRectangle({New TORTERIOPoint(90, 85), New TORTERIOPoint(110, 85), New TORTERIOPoint(110, 105), New TORTERIOPoint(90, 105)}, False)
        Assert.Equal(New String() {"E"}, tDoc.SelectedObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).ToArray())
        ' The grips are gathered again because the selection has changed.
        tGrips = tDoc.GripPoints.Cast(Of ISHGGripPoint)().ToDictionary(Function(g) g.Index)
        ClickAt(tDoc, 120, 85)
        ClickAt(tDoc, 130, 85)
        AssertNear(110, tArc.Center.X)
        ' The grip objects gathered before the drag report the new position, 120 + 10.
        AssertNear(130, tGrips(2).X)

        ' A running command snaps to both centres.
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PolyLine)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(0, 0)), LeftButton(), Nothing)
        ' Each of the two arcs offers its centre as a snap point.
        Assert.Equal(2, tDoc.SnapPoints.Count)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)

        ' A fixed-screen arc stays where it stood on the screen when the view pans 20 units.
        tDoc.AddEllipticalArc("F", New TORTERIOPoint(30, 30), New TORTERIOPoint(20, 40), New TORTERIOPoint(40, 20), 0, 180).FixedScreen = True
        ' The view now starts 20 units further along x.
        tDoc.SetViewPortCAD(20, 0, 220, 150)
        tBitmap = Render(tDoc)
        ' The fixed arc's top, drawn at CAD (30, 40) before the pan, now shows where CAD (50, 40)
        ' maps.
        Assert.True(InkAt(tBitmap, tDoc, 50, 40))
        Assert.False(InkAt(tBitmap, tDoc, 30, 40))
    End Sub

    ''' <summary>
    ''' The handler counts its Draw calls so a test can see whether rendering went through it.
    ''' </summary>
    Private Class CountingHandler
        Inherits ISHGScriptIconHandlerBase
        Public Draws As Integer
        Public Overrides Sub Draw(ByVal g As Graphics, ByVal icon As ISHGScriptIcon)
            Draws += 1
        End Sub
    End Class

    <Fact>
    Public Sub ScriptIconWithoutHandlerIsAMarkerThatSelectsMovesRotatesAndCopies()
        Dim tDoc As ISHGDocument = NewDocument()
        ' No handler is registered for the kind "window", so the icon draws as a plain marker.
        Dim tIcon As ISHGScriptIcon = tDoc.AddScriptIcon("", New TORTERIOPoint(100, 75), "window")
        Assert.True(InkAt(Render(tDoc), tDoc, 101, 76))
        ' Bounds in CAD units: the 12-pixel marker is 3 units wide.
        Dim tBounds As RectangleF = tIcon.GetBounds()
        Assert.True(tBounds.Contains(100, 75))
        ' 12 pixels make 3 units, so this view draws 4 pixels per unit.
        Assert.InRange(tBounds.Width, 2.9, 3.1)
        ClickAt(tDoc, 100, 75)
        Assert.True(tIcon.Selected)
        ' The icon offers a single grip, at its position.
        Assert.Equal(1, tDoc.GripPoints.Count)
        ' Clicking the grip and then moving and clicking again carries the icon from x 100 to 120.
        ClickAt(tDoc, 100, 75)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(120, 75)), LeftButton(), Nothing)
        tDoc.MouseClick(New TORTERIOPoint(120, 75), LeftButton(), False)
        AssertNear(120, tIcon.X)

        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Rotate, New Object() {tDoc.GripPoints(0)})
        Dim tForm As Form = Application.OpenForms.OfType(Of FRotateGraphObject)().Single()
        tForm.Controls.OfType(Of NumericUpDown)().Single().Value = 90
        ' InRotate is set while the dialog previews the angle, and "OK" commits it and clears the
        ' flag.
        Assert.True(tIcon.InRotate)
        tForm.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
        Assert.Equal(90, tIcon.Rotation)
        Assert.False(tIcon.InRotate)

        ' The Move command drops the icon 20 along; the Copy command drops a copy under a new name
        ' 20 up.
        DragSelection(tDoc, ISHGDocument.DrawCommands.Move, New TORTERIOPoint(120, 75), New TORTERIOPoint(140, 75))
        tDoc.MouseClick(New TORTERIOPoint(140, 75), LeftButton(), False)
        AssertNear(140, tIcon.X)
        ClickAt(tDoc, 140, 75)
        DragSelection(tDoc, ISHGDocument.DrawCommands.Copy, New TORTERIOPoint(140, 75), New TORTERIOPoint(140, 95))
        tDoc.MouseClick(New TORTERIOPoint(140, 95), LeftButton(), False)
        ' The copy is found under the icon's name with "_1" appended, 20 higher, while the
        ' original keeps y 75.
        AssertNear(95, CType(tDoc.GraphObjects(tIcon.Name & "_1"), ISHGScriptIcon).Y)
        AssertNear(75, tIcon.Y)

        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PolyLine)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(0, 0)), LeftButton(), Nothing)
        ' Original and copy each give one snap point.
        Assert.Equal(2, tDoc.SnapPoints.Count)
    End Sub

    <Fact>
    Public Sub ScriptIconDrawsThroughItsRegisteredHandler()
        Dim tHandler As New CountingHandler()
        ' Icons of the kind "counted" draw through this handler.
        ISHGScriptIconManager.RegisterHandler("counted", tHandler)
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddScriptIcon("", New TORTERIOPoint(100, 75), "counted")
        tDoc.AddScriptIcon("", New TORTERIOPoint(50, 75), "window")
        Render(tDoc)
        ' Only the "counted" icon reaches the handler, so one Render gives one call. The "window"
        ' icon does not add to the count.
        Assert.Equal(1, tHandler.Draws)
    End Sub

    Private Class Viewer
        Implements IIfcViewer
        ''' <summary>
        ''' Elements whose HID reads "hidden" count as hidden, and the CAD position takes its X from
        ''' the entity label.
        ''' </summary>
        Public Function IsHidden(ByVal element As TORTERIOIfcElement) As Boolean Implements IIfcViewer.IsHidden
            Return element.HID = "hidden"
        End Function
        Public Function GetCadPosition(ByVal element As TORTERIOIfcElement) As TORTERIOPoint Implements IIfcViewer.GetCadPosition
            Return New TORTERIOPoint(element.EntityLabel, 0)
        End Function
    End Class

    <Fact>
    Public Sub IfcElementReadsItsIdsAndAsksItsViewer()
        Dim tElement As New TORTERIOIfcElement(New Viewer(), Nothing) With {.EntityLabel = 7, .IfcClass = "IfcWall", .FriendlyName = "Wand"}
        ' An element with no HID property reads as an empty string.
        Assert.Equal("", tElement.HID)
        tElement.SetHid("hidden")
        Assert.Equal("hidden", tElement.HID)
        ' SetHid stores the value as a property keyed "ID-Daten_HID" whose name is "HID".
        Assert.Equal("HID", tElement.IfcProperties("ID-Daten_HID").Name)
        ' A second call replaces the value, and "shown" is not hidden for this viewer.
        tElement.SetHid("shown")
        Assert.Equal("shown", tElement.HID)
        Assert.False(tElement.IsHidden)
        ' RKVId reads the value stored under the key "ID-Daten_RKVID".
        tElement.IfcProperties.Add("ID-Daten_RKVID", New PropertyValue("ID-Daten_RKVID", "R1", "RKVID", "ID-Daten", "", "String"))
        Assert.Equal("R1", tElement.RKVId)
        Assert.Equal(7, tElement.CadPosition.X)
        ' ToString joins the IFC class and the friendly name with ", ".
        Assert.Equal("IfcWall, Wand", tElement.ToString())
        ' An element without a viewer has no CAD position.
        Assert.Null(New TORTERIOIfcElement(Nothing, Nothing).CadPosition)
    End Sub

    <Fact>
    Public Sub RefImageSerializesKeyAndImageText()
        Using tStream As New MemoryStream()
            Dim tFormatter As New BinaryFormatter()
            ' The round trip through BinaryFormatter must keep both the key and the image text
            ' unchanged.
            tFormatter.Serialize(tStream, New RefImage() With {.Key = "k", .Image64 = "aW1n"})
            tStream.Position = 0
            Dim tLoaded As RefImage = CType(tFormatter.Deserialize(tStream), RefImage)
            Assert.Equal("k", tLoaded.Key)
            Assert.Equal("aW1n", tLoaded.Image64)
        End Using
    End Sub

End Class
