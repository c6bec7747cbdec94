''' <summary>
''' Drives a document through its mouse and command entry points and checks selection, grips, hit
''' tests, drawing commands and screen drawing. Clicks and asserts use CAD coordinates. MouseMove
''' takes screen points from TransformPoint, and MouseClick and MouseDown take the CAD point. A
''' drawing command starts with ExcecuteCmd, collects clicks, and ends with Commit, with Abort, or
''' by itself for single-click commands. Each end is reported to the handler set by
''' SetCommandCommitAbortEventHandler, which several tests use to capture the object or positions at
''' that moment. Hit tests only report objects with attached data, which is why AddSquare sets
''' AttachedObjects to the square's name.
''' </summary>
Public Class MouseTests

    ''' <summary>A square polyline, closed, with the host's data attached so hit tests report it.</summary>
    Private Shared Function AddSquare(ByVal doc As ISHGDocument, ByVal name As String, ByVal x As Double, ByVal y As Double) As ISHGPolyLine
        Dim tSquare As ISHGPolyLine = doc.AddPolyLine(name, New TORTERIOPoint() {New TORTERIOPoint(x, y), New TORTERIOPoint(x + 10, y), New TORTERIOPoint(x + 10, y + 10), New TORTERIOPoint(x, y + 10)})
        ' The square is closed, so the edge from (x, y + 10) back to (x, y) is part of it.
        tSquare.Closed = True
        tSquare.AttachedObjects = name
        Return tSquare
    End Function

    <Fact>
    Public Sub HitTestFiltersByTradeAndDrawOrder()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tLow As ISHGPolyLine = AddSquare(tDoc, "Low", 10, 10)
        ' The circle sits at the square's centre, so both objects lie under (15, 15).
        Dim tHigh As ISHGBase = New ISHGCircle("High", New TORTERIOPoint(15, 15), 4)
        tHigh.AttachedObjects = "High"
        tDoc.AddGraphObject(tHigh, "Upper")
        ' The circle's layer gets draw order 5 and trade 3, while the square stays on layer "0".
        tDoc.LayerManager.GetLayer("Upper").DrawOrder = 5
        tDoc.LayerManager.GetLayer("Upper").Attribut1 = 3
        Dim tAt As PointF = tDoc.TransformPoint(New TORTERIOPoint(15, 15))

        ' With these flags both objects are reported, whatever their layers' draw order or trade.
        Dim tHits As ArrayList = tDoc.GetGraphElementsByPoint(tAt, Nothing, True, True, False)
        Assert.Equal(2, tHits.Count)
        ' With the draw order checked, only the lowest order counts.
        Assert.Equal(New Object() {tLow}, tDoc.GetGraphElementsByPoint(tAt, Nothing, True).ToArray())
        ' Trade 7 leaves out the layer of trade 3; layer "0" (Attribut1 0) belongs to every trade.
        Assert.Equal(New Object() {tLow}, tDoc.GetGraphElementsByPoint(tAt, Nothing, True, True, False, 7).ToArray())
        ' Objects without attached data are hit but not reported.
        tLow.AttachedObjects = Nothing
        tHigh.AttachedObjects = Nothing
        Assert.Empty(tDoc.GetGraphElementsByPoint(tAt, Nothing, True, True, False))
    End Sub

    <Fact>
    Public Sub ClickSelectsAndTypeSearchFindsExactType()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        tDoc.AddLine("L", New TORTERIOPoint(50, 50), New TORTERIOPoint(60, 50))
        ' (15, 10) lies on the bottom edge of square A, which runs from x 10 to 20.
        ClickAt(tDoc, 15, 10)
        Assert.Equal("A", CType(tDoc.SelectedObjects(0), ISHGBase).Name)
        ' A closed square shows one grip for each of its four vertices.
        Assert.Equal(4, tDoc.GripPoints.Count)

        ' ISHGLinie derives from ISHGPolyLine, but the type search matches exactly.
        Dim tFound = tDoc.GetGraphElementsByType(GetType(ISHGLinie))
        Assert.Equal(1, tFound.Count)
        ' The type search also selects what it finds and drops the earlier selection of A.
        Assert.True(CType(tFound("L"), ISHGBase).Selected)
        Assert.False(CType(tDoc.GraphObjects("A"), ISHGBase).Selected)
    End Sub

    <Fact>
    Public Sub RectangleSelectsAndDeselectsWithOneNotification()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        tDoc.AddCircle("B", New TORTERIOPoint(40, 40), 3)
        tDoc.AddCircle("C", New TORTERIOPoint(150, 100), 3)
        Dim tNotified As Integer = 0
        tDoc.SetSelectionChangedEventhandler(Sub(s, e) tNotified += 1)
        ' The rectangle (0, 0)-(60, 60) holds square A and circle B, but not circle C at (150,
        ' 100).
        Dim tRect() As TORTERIOPoint = {New TORTERIOPoint(0, 0), New TORTERIOPoint(60, 0), New TORTERIOPoint(60, 60), New TORTERIOPoint(0, 60)}

        tDoc.SelectionMode = ISHGDocument.SelectionModeEnum.MultiSelection
        tDoc.MouseSelectRectangle(tRect, False)
        Assert.Equal(New String() {"A", "B"}, tDoc.SelectedObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).ToArray())
        ' Four grips come from the square's vertices and one from the circle, and the two
        ' selections raise a single notification.
        Assert.Equal(5, tDoc.GripPoints.Count)
        Assert.Equal(1, tNotified)

        ' Passing True deselects what the rectangle covers, and the grips go with the selection.
        tDoc.MouseSelectRectangle(tRect, True)
        Assert.Empty(tDoc.SelectedObjects)
        Assert.Empty(tDoc.GripPoints)

        tDoc.MouseSelectRectangle(tRect, False)
        ' DeselectObject removes only A, and DeselectObjects clears the rest.
        tDoc.DeselectObject(CType(tDoc.GraphObjects("A"), ISHGBase))
        Assert.Equal(1, tDoc.SelectedObjects.Count)
        tDoc.DeselectObjects()
        Assert.Empty(tDoc.SelectedObjects)
    End Sub

    <Fact>
    Public Sub SingleSelectionKeepsOnlyTheLastObject()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        AddSquare(tDoc, "B", 40, 40)
        ClickAt(tDoc, 15, 10)
        ' In the default single selection the second click replaces the first, so only B's four
        ' grips remain.
        ClickAt(tDoc, 45, 40)
        Assert.Equal(New String() {"B"}, tDoc.SelectedObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).ToArray())
        Assert.Equal(4, tDoc.GripPoints.Count)
    End Sub

    <Fact>
    Public Sub NeighboursAreElementsOfTheTradeInReach()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tA As ISHGPolyLine = AddSquare(tDoc, "A", 10, 10)
        ' B starts 5 units right of A's right side at x 20, which is within reach 10. "Far" is
        ' well out of reach.
        AddSquare(tDoc, "B", 25, 10)
        AddSquare(tDoc, "Far", 150, 100)
        Dim tOther As ISHGPolyLine = AddSquare(tDoc, "Other", 10, 25)
        ' "Other" is just as close as B, 5 above A, but its trade 2 differs from A's, so it is
        ' left out.
        tOther.GewerkID = 2
        Dim tNear As List(Of ISHGBase) = tDoc.GetNeighborElements(tA, 10)
        ' The result includes A itself, so two names come back.
        Assert.Equal(New String() {"A", "B"}, tNear.Select(Function(o) o.Name).ToArray())
        tDoc.SelectionMode = ISHGDocument.SelectionModeEnum.MultiSelection
        tDoc.SelectNeighborElements(tA, 10)
        Assert.Equal(2, tDoc.SelectedObjects.Count)
    End Sub

    <Fact>
    Public Sub HoverFindsObjectAndRaisesToolTip()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tSquare As ISHGPolyLine = AddSquare(tDoc, "A", 10, 10)
        Dim tAsked As Object = Nothing
        tDoc.SetToolTipRequestEventHandler(Sub(s, e) tAsked = s)
        tDoc.QuickInfoDelay = 10
        ' MouseMove returns the object under the pointer at once, and the tool tip request comes
        ' later.
        Dim tFound As ISHGBase = tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(15, 15)), LeftButton(), Nothing)
        Assert.Same(tSquare, tFound)
        Dim tUntil As DateTime = DateTime.Now.AddSeconds(5)
        ' Windows messages are pumped until the request arrives or 5 seconds pass, whichever comes
        ' first.
        While tAsked Is Nothing AndAlso DateTime.Now < tUntil
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.Same(tSquare, tAsked)
        ' Over empty space MouseMove returns Nothing.
        Assert.Null(tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(100, 100)), LeftButton(), Nothing))
    End Sub

    <Fact>
    Public Sub PolyLineCommandDrawsThreePointsAndCommits()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tEvents As New List(Of CommandCommitAbortEventArgs)
        tDoc.SetCommandCommitAbortEventHandler(Sub(s, e) tEvents.Add(e))
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PolyLine)
        ClickAt(tDoc, 10, 10)
        ClickAt(tDoc, 50, 10)
        ClickAt(tDoc, 50, 50)
        ' Commit ends the command, leaving a three-point polyline that can be serialized. The last
        ' event names the command and the object and is not marked as aborted.
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
        Dim tLine As ISHGPolyLine = CType(tDoc.GraphObjects(0), ISHGPolyLine)
        Assert.Equal(3, tLine.Points.Length)
        Assert.Equal(50, tLine.Points(2).Y)
        Assert.True(tLine.CanSerialize)
        Dim tCommit As CommandCommitAbortEventArgs = tEvents.Last()
        Assert.Equal(ISHGDocument.DrawCommands.PolyLine, tCommit.ActiveCommand)
        Assert.Same(tLine, tCommit.ActiveObject)
        Assert.False(tCommit.Aborted)
        Assert.False(tDoc.CMDActive)
    End Sub

    <Fact>
    Public Sub AbortRemovesThePartlyDrawnObject()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tEvents As New List(Of CommandCommitAbortEventArgs)
        tDoc.SetCommandCommitAbortEventHandler(Sub(s, e) tEvents.Add(e))
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Area)
        ClickAt(tDoc, 10, 10)
        ClickAt(tDoc, 50, 10)
        ' Abort after two points of an area takes the unfinished object out of the document and
        ' reports Aborted.
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        Assert.Empty(tDoc.GraphObjects)
        Assert.True(tEvents.Last().Aborted)
    End Sub

    <Theory>
    <InlineData(ISHGDocument.DrawCommands.Area, True, False, False)>
    <InlineData(ISHGDocument.DrawCommands.FilledArea, True, True, False)>
    <InlineData(ISHGDocument.DrawCommands.Mea_PolyLine, False, False, True)>
    <InlineData(ISHGDocument.DrawCommands.Mea_Angle, False, False, True)>
    <InlineData(ISHGDocument.DrawCommands.Mea_Area, True, False, True)>
    <InlineData(ISHGDocument.DrawCommands.Mea_AreaFilled, True, True, True)>
    Public Sub AreaAndMeasuringCommandsSetTheirFlags(ByVal command As String, ByVal closed As Boolean, ByVal filled As Boolean, ByVal measured As Boolean)
        Dim tDoc As ISHGDocument = NewDocument()
        ' Each command draws a three-point polyline, and the flags checked after Commit tell
        ' closed, filled and measured apart.
        tDoc.ExcecuteCmd(command)
        ClickAt(tDoc, 10, 10)
        ClickAt(tDoc, 50, 10)
        ClickAt(tDoc, 50, 50)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
        Dim tLine As ISHGPolyLine = CType(tDoc.GraphObjects(0), ISHGPolyLine)
        Assert.Equal(3, tLine.Points.Length)
        Assert.Equal(closed, tLine.Closed)
        Assert.Equal(filled, tLine.Filled)
        Assert.Equal(measured, tLine.M_Show)
    End Sub

    <Fact>
    Public Sub MeasuredAreaShowsItsAreaAndSideLengths()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Mea_Area)
        ClickAt(tDoc, 10, 10)
        ClickAt(tDoc, 50, 10)
        ClickAt(tDoc, 50, 40)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
        ' The measure texts are read after a Render, when they exist. Format builds the expected
        ' strings so the decimal sign matches the current culture.
        Render(tDoc)
        Dim tTexts As List(Of String) = CType(tDoc.GraphObjects(0), ISHGBase).MeasureObjects.Cast(Of ISHGText)().Select(Function(t) t.Text).ToList()
        ' The triangle's area is 40 * 30 / 2; its sides are 40, 30 and 50, and 120 long in all.
        Assert.Contains(Format(600.0, "0.00"), tTexts)
        Assert.Contains(Format(50.0, "0.00"), tTexts)
        Assert.Contains(Format(120.0, "0.00"), tTexts)
    End Sub

    <Fact>
    Public Sub CircleCommandTakesItsRadiusFromTheSecondClick()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.FilledCircle)
        ' As in the host, each click lands where the mouse rests; resting on the centre gives
        ' radius 0, which draws nothing.
        Dim tCentre As PointF = tDoc.TransformPoint(New TORTERIOPoint(50, 50))
        Dim tRim As PointF = tDoc.TransformPoint(New TORTERIOPoint(50, 62))
        ' MouseClick gets the CAD point back from the screen point, so both calls refer to the
        ' same spot.
        tDoc.MouseClick(tDoc.TransformPointCAD(tCentre), LeftButton(), False)
        tDoc.MouseMove(tCentre, LeftButton(), Nothing)
        Assert.Equal(0, CType(tDoc.GraphObjects(0), ISHGCircle).Radius)
        Render(tDoc)
        ' Resting 12 units above the centre sets the radius before the second click commits.
        tDoc.MouseMove(tRim, LeftButton(), Nothing)
        tDoc.MouseClick(tDoc.TransformPointCAD(tRim), LeftButton(), False)
        Dim tBitmap As Bitmap = Render(tDoc)
        Assert.True(InkAt(tBitmap, tDoc, 50, 62))
        ' The filled circle has radius 62 - 50 = 12, so (50, 62) is on its rim and (50, 66) lies 4
        ' beyond it.
        Assert.False(InkAt(tBitmap, tDoc, 50, 66))
        Dim tCircle As ISHGCircle = CType(tDoc.GraphObjects(0), ISHGCircle)
        Assert.Equal(12, tCircle.Radius, 6)
        Assert.True(tCircle.Filled)
        Assert.False(tDoc.CMDActive)
    End Sub

    <Fact>
    Public Sub SingleClickCommandsPlaceAndCommit()
        Dim tDoc As ISHGDocument = NewDocument()
        ' SymbolBlock places an instance of an existing definition, so "Block" is defined first
        ' with a small circle as geometry.
        tDoc.AddGroupDefiniton("Block").GeometryDefinitions.Add(New ISHGCircle("G", New TORTERIOPoint(0, 0), 1))
        Dim tCommitted As New List(Of Object)
        ' Only Commit events are collected, one for each of the four single-click commands.
        tDoc.SetCommandCommitAbortEventHandler(Sub(s, e) If e.Command = ISHGDocument.DrawCommands.Commit Then tCommitted.Add(e.ActiveObject))

        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Text)
        ClickAt(tDoc, 10, 10)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Symbol, New Object() {SystemIcons.Information})
        ClickAt(tDoc, 20, 10)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.SymbolBlock, New Object() {"Block"})
        ClickAt(tDoc, 30, 10)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PointId)
        ClickAt(tDoc, 40, 10)

        Assert.IsType(Of ISHGText)(tCommitted(0))
        ' A placed text starts with the text "Text123".
        Assert.Equal("Text123", CType(tCommitted(0), ISHGText).Text)
        Assert.IsType(Of ISHGIcon)(tCommitted(1))
        Assert.Equal("Block", CType(tCommitted(2), ISHGGroupInstance).BlockName)
        ' PointId commits the clicked point itself rather than a graph object. That is why four
        ' commits leave only three objects: the text, the icon and the block instance.
        Assert.Equal(40, CType(tCommitted(3), TORTERIOPoint).X)
        Assert.Equal(3, tDoc.GraphObjects.Count)
    End Sub

    <Fact>
    Public Sub CopyThemeValsClickDeselectsTheObjectThere()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        ClickAt(tDoc, 15, 10)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.CopyThemeVals)
        ' With CopyThemeVals running, a click on the selected square deselects it.
        ClickAt(tDoc, 15, 10)
        Assert.Empty(tDoc.SelectedObjects)
    End Sub

    <Fact>
    Public Sub ClickSnapsToTheNearestSnapPoint()
        Dim tDoc As ISHGDocument = NewDocument()
        ' The script icon at (50, 50) is the document's only snap point and the first object, so
        ' the new polyline is object 1.
        tDoc.AddScriptIcon("S", New TORTERIOPoint(50, 50))
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PolyLine)
        ' The click at (51, 51) snaps to the icon, so the first vertex lands exactly at (50, 50).
        ClickAt(tDoc, 51, 51)
        Assert.Single(tDoc.SnapPoints)
        Dim tLine As ISHGPolyLine = CType(tDoc.GraphObjects(1), ISHGPolyLine)
        Assert.Equal(50, tLine.Points(0).X)
        Assert.Equal(50, tLine.Points(0).Y)
        ' Beyond 25 screen units the click stays where it is.
        ClickAt(tDoc, 60, 50)
        Assert.Equal(60, tLine.Points(1).X)
    End Sub

    <Fact>
    Public Sub DeleteKeepsReadOnlyObjects()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        ' B is read-only. Both squares get selected, but Delete removes only A.
        AddSquare(tDoc, "B", 40, 40).IsReadonly = True
        Dim tBeforeDelete As ArrayList = Nothing
        ' The BeforeDelete event carries a list of the objects about to be deleted.
        tDoc.SetCommandCommitAbortEventHandler(Sub(s, e) If e.ActiveCommand = ISHGDocument.DrawCommands.BeforeDelete Then tBeforeDelete = CType(e.ActiveObject, ArrayList))
        tDoc.SelectionMode = ISHGDocument.SelectionModeEnum.MultiSelection
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Delete)
        ClickAt(tDoc, 15, 10)
        ClickAt(tDoc, 45, 40)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
        ' Only A is reported, B stays in the document, and deleting clears the grips.
        Assert.Equal("A", CType(tBeforeDelete(0), ISHGBase).Name)
        Assert.Equal(New String() {"B"}, tDoc.GraphObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).ToArray())
        Assert.Empty(tDoc.GripPoints)
    End Sub

    ''' <summary>Select at (15, 10), start the command, pick at (10, 10), move to (30, 10), drop there.</summary>
    Private Shared Sub PickAndDrag(ByVal doc As ISHGDocument, ByVal command As String)
        ClickAt(doc, 15, 10)
        DragSelection(doc, command, New TORTERIOPoint(10, 10), New TORTERIOPoint(30, 10))
    End Sub

    <Fact>
    Public Sub CopyDropsACopyUnderANewName()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        PickAndDrag(tDoc, ISHGDocument.DrawCommands.Copy)
        ' The click at the drop point commits the copy, which follows A as object 1.
        tDoc.MouseClick(New TORTERIOPoint(30, 10), LeftButton(), False)
        Dim tCopy As ISHGPolyLine = CType(tDoc.GraphObjects(1), ISHGPolyLine)
        Assert.NotEqual("A", tCopy.Name)
        ' The copy's first vertex moves by the drag: 10 + 20 = 30.
        AssertNear(30, tCopy.Points(0).X)
        Assert.Equal(10, CType(tDoc.GraphObjects("A"), ISHGPolyLine).Points(0).X)

        ' An attribute that stands in the document is copied into it like every other kind.
        Dim tAttribute As ISHGAttribute = tDoc.AddAttribute("AT", New TORTERIOPoint(30, 40), "Wert")
        tAttribute.AttachedObjects = "AT"
        ClickAt(tDoc, 30, 40)
        DragSelection(tDoc, ISHGDocument.DrawCommands.Copy, New TORTERIOPoint(30, 40), New TORTERIOPoint(30, 10))
        tDoc.MouseClick(New TORTERIOPoint(30, 10), LeftButton(), False)
        ' The copy of attribute "AT" is named "AT_1" and lands 30 lower, while the original keeps
        ' y 40.
        AssertNear(10, CType(tDoc.GraphObjects("AT_1"), ISHGAttribute).Y)
        Assert.Equal(40, tAttribute.Y)
    End Sub

    <Fact>
    Public Sub AbortUndoesCopyAndMove()
        Dim tDoc As ISHGDocument = NewDocument()
        AddSquare(tDoc, "A", 10, 10)
        PickAndDrag(tDoc, ISHGDocument.DrawCommands.Copy)
        ' Aborting the copy leaves only the original.
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        Assert.Equal(1, tDoc.GraphObjects.Count)

        PickAndDrag(tDoc, ISHGDocument.DrawCommands.Move)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        Dim tBitmap As Bitmap = Render(tDoc)
        ' After the aborted move, the square's left side is drawn at x 10 again, not 20 further at
        ' x 30.
        Assert.True(InkAt(tBitmap, tDoc, 10, 15))
        Assert.False(InkAt(tBitmap, tDoc, 30, 15))
    End Sub

    <Fact>
    Public Sub MoveDropsTheObjectsAtTheNewPlaceWithOneCommit()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tA As ISHGPolyLine = AddSquare(tDoc, "A", 10, 10)
        Dim tB As ISHGPolyLine = AddSquare(tDoc, "B", 40, 40)
        ' Where the two squares stand at each Commit.
        Dim tAtCommit As New List(Of Double)
        ' The positions are recorded at each Commit, so the test can see that one Commit already
        ' carries both moved squares.
        tDoc.SetCommandCommitAbortEventHandler(Sub(s, e) If e.Command = ISHGDocument.DrawCommands.Commit Then tAtCommit.AddRange({tA.Points(0).X, tB.Points(0).X}))
        tDoc.SelectionMode = ISHGDocument.SelectionModeEnum.MultiSelection
        ' B is selected first in multi-selection, and PickAndDrag then adds A by clicking it.
        ClickAt(tDoc, 45, 40)
        PickAndDrag(tDoc, ISHGDocument.DrawCommands.Move)
        tDoc.MouseClick(New TORTERIOPoint(30, 10), LeftButton(), False)
        Assert.Equal(2, tAtCommit.Count)
        ' Both squares move by 20: A from 10 to 30 and B from 40 to 60.
        AssertNear(30, tAtCommit(0))
        AssertNear(60, tAtCommit(1))
    End Sub

    <Fact>
    Public Sub GripMovesAVertexAndAbortPutsItBack()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tSquare As ISHGPolyLine = AddSquare(tDoc, "A", 10, 10)
        ClickAt(tDoc, 15, 10)
        ' Click the grip of vertex 1, drag it to (30, 5), click again.
        ClickAt(tDoc, 20, 10)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(30, 5)), LeftButton(), Nothing)
        ' The vertex follows the mouse before the second click, and that click drops the grip.
        AssertNear(30, tSquare.Points(1).X)
        tDoc.MouseClick(New TORTERIOPoint(30, 5), LeftButton(), False)
        Assert.Null(tDoc.SelectedGripPoint)
        AssertNear(5, tSquare.Points(1).Y)

        ' A click within reach of the grip, not on it; Abort puts the vertex back where it was.
        Dim tBefore As New TORTERIOPoint(tSquare.Points(1).X, tSquare.Points(1).Y)
        ' A click 1 unit off the grip still picks it up.
        ClickAt(tDoc, tBefore.X + 1, tBefore.Y + 1)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(40, 40)), LeftButton(), Nothing)
        tDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        ' Abort restores the exact coordinates stored before the drag.
        Assert.Equal(tBefore.X, tSquare.Points(1).X)
        Assert.Equal(tBefore.Y, tSquare.Points(1).Y)
    End Sub

    <Fact>
    Public Sub ReadOnlyGripDoesNotMove()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tSquare As ISHGPolyLine = AddSquare(tDoc, "A", 10, 10)
        tSquare.IsReadonly = True
        ClickAt(tDoc, 15, 10)
        ClickAt(tDoc, 20, 10)
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(30, 5)), LeftButton(), Nothing)
        ' A read-only object's grip can be picked, but the vertex stays at x 20.
        Assert.Equal(20, tSquare.Points(1).X)
    End Sub

    <Fact>
    Public Sub DoubleClickOpensAViewThatFollowsADrag()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tView As TORTERIOView = tDoc.AddView("", New Rectangle(100, 100, 200, 100), Nothing)
        tView.AttachedObjects = "view"
        Dim tInside As New TORTERIOPoint(50, 112.5)
        ' A double click inside the view opens it, and a drag then moves the open view.
        tDoc.MouseDblClick(tInside)
        Assert.True(tView.Opened)
        tDoc.MouseDown(tInside, LeftButton())
        ' The 5-unit drag becomes 20 pixels at this view's 4 pixels per unit.
        tDoc.MouseMove(tDoc.TransformPoint(New TORTERIOPoint(55, 112.5)), LeftButton(), Nothing)
        ' Dragged 20 pixels right, the view is hit at x 310 on screen, outside where it began.
        Assert.True(tView.PointInObject(New TORTERIOPoint(310, 150)))
        ' A double click elsewhere closes it.
        tDoc.MouseDblClick(New TORTERIOPoint(190, 10))
        Assert.False(tView.Opened)
    End Sub

    ''' <summary>The pixels of the bound control's column x from y 20 to 70, read from the screen.</summary>
    Private Shared Function ScreenColumn(ByVal control As Control, ByVal x As Integer) As Integer()
        Using tBitmap As New Bitmap(1, 50)
            Using tG As Graphics = Graphics.FromImage(tBitmap)
                ' The pixels are taken from the screen, not from a rendered bitmap, so the form
                ' has to be shown and painted before sampling.
                tG.CopyFromScreen(control.PointToScreen(New Point(x, 20)), Point.Empty, tBitmap.Size)
            End Using
            ' Colours become ARGB integers so two columns can be compared as arrays.
            Return Enumerable.Range(0, 50).Select(Function(y) tBitmap.GetPixel(0, y).ToArgb()).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub ReversibleFrameAndCursorCrossInvertAndTheNextCallPutsBack()
        Using tForm As New Form() With {.BackColor = Color.White, .ClientSize = New Size(300, 200)}
            tForm.Show()
            Application.DoEvents()
            Dim tDoc As ISHGDocument = NewDocument()
            tDoc.SetBoundControl(tForm)
            Dim tBefore() As Integer = ScreenColumn(tForm, 100)
            tDoc.BeginRevFrameDraw(New PointF(10, 10))
            ' The frame from (10, 10) to (100, 80) has its right side on column 100, inside the
            ' sampled rows 20 to 70.
            tDoc.DrawRevFrame(New PointF(100, 80), True)
            Assert.NotEqual(tBefore, ScreenColumn(tForm, 100))
            ' The next call erases the previous frame before drawing one to (120, 90). That
            ' frame's top and bottom, at y 10 and 90, fall outside the sampled rows, so the column
            ' reads as before.
            tDoc.DrawRevFrame(New PointF(120, 90))
            Assert.Equal(tBefore, ScreenColumn(tForm, 100))
            ' EndRevFrameDraw closes the frame drawing before the cursor cross is tested.
            tDoc.EndRevFrameDraw()
            ' The cursor cross likewise, its vertical stroke on column 150.
            tBefore = ScreenColumn(tForm, 150)
            ' The cross at (150, 45) puts its vertical stroke on column 150.
            tDoc.DrawMouse(New Point(150, 45))
            Assert.NotEqual(tBefore, ScreenColumn(tForm, 150))
            ' Drawing the cross at (250, 45) first restores the pixels of the one at 150.
            tDoc.DrawMouse(New Point(250, 45))
            Assert.Equal(tBefore, ScreenColumn(tForm, 150))
        End Using
    End Sub

End Class
