''' <summary>
''' Drawing is tested by rendering a document into a bitmap and reading pixels where CAD points land
''' on the screen, so each check relies on the same CAD-to-screen mapping the document tests pin
''' down. Most tests build a fresh document, add objects, render it and then look for ink or a known
''' colour. Others call Draw, DrawGrid and ForceRedraw on an 800 by 600 Graphics of their own, or
''' exercise the brush manager and the native text renderer directly.
''' </summary>
Public Class DrawingTests

    <Fact>
    Public Sub EveryKindIsDrawnWhereItsGeometryLies()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddLine("", New TORTERIOPoint(10, 10), New TORTERIOPoint(30, 10))
        Dim tArea As ISHGPolyLine = tDoc.AddPolyLine("", New TORTERIOPoint() {New TORTERIOPoint(40, 10), New TORTERIOPoint(60, 10), New TORTERIOPoint(60, 30)})
        ' Closed and Filled together ink the inside: at x = 55 the triangle spans y from 10 up to
        ' 25, so (55, 15) lies within it.
        tArea.Closed = True
        tArea.Filled = True
        tDoc.AddCircle("", New TORTERIOPoint(100, 20), 5)
        tDoc.AddEllipse("", New TORTERIOPoint(130, 20), New TORTERIOPoint(120, 25), New TORTERIOPoint(140, 15))
        ' With centre (170, 20) and radius 5, (170, 25) sits at 90 degrees at the end of the
        ' sweep, while (170, 15) at 270 degrees lies outside it.
        tDoc.AddArc("", New TORTERIOPoint(170, 20), 0, 90, 5)
        tDoc.AddText("", New TORTERIOPoint(10, 60), "Text").CadHeight = 3
        Dim tRed As New Bitmap(8, 8)
        ' The icon is solid red, so the pixel at its insertion point can be checked for red.
        Graphics.FromImage(tRed).Clear(Color.Red)
        tDoc.AddIcon("", New TORTERIOPoint(60, 60), tRed)
        Dim tHatch As ISHGHatch = tDoc.AddHatch("", "Cross")
        ' The hatch gets its outline only after it is added; (100, 60) lies on its left edge.
        tHatch.Points = New TORTERIOPoint() {New TORTERIOPoint(100, 50), New TORTERIOPoint(120, 50), New TORTERIOPoint(120, 70), New TORTERIOPoint(100, 70)}

        Dim tBitmap As Bitmap = Render(tDoc)
        Assert.True(InkAt(tBitmap, tDoc, 20, 10), "line")
        Assert.True(InkAt(tBitmap, tDoc, 55, 15), "filled polyline")
        Assert.True(InkAt(tBitmap, tDoc, 105, 20), "circle")
        Assert.True(InkAt(tBitmap, tDoc, 140, 20), "ellipse")
        Assert.True(InkAt(tBitmap, tDoc, 170, 25), "arc")
        Assert.False(InkAt(tBitmap, tDoc, 170, 15), "arc, outside its sweep")
        Assert.True(InkAt(tBitmap, tDoc, 11, 61), "text")
        Assert.True(InkAt(tBitmap, tDoc, 100, 60), "hatch")
        Assert.False(InkAt(tBitmap, tDoc, 80, 100), "empty paper")
        Dim tIconAt As PointF = tDoc.TransformPoint(New TORTERIOPoint(60, 60))
        Assert.Equal(Color.Red.ToArgb(), tBitmap.GetPixel(CInt(tIconAt.X), CInt(tIconAt.Y)).ToArgb())
    End Sub

    <Fact>
    Public Sub FrozenLayersAreHiddenAndPrintingDrawsOnlyPrintableLayers()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddGraphObject(New ISHGCircle("F", New TORTERIOPoint(50, 50), 5), "Frozen")
        tDoc.AddGraphObject(New ISHGCircle("N", New TORTERIOPoint(100, 50), 5), "NotPrinted")
        ' A frozen layer is hidden on screen. A layer that is not printable is still drawn until
        ' IsPrinting is set.
        tDoc.LayerManager.GetLayer("Frozen").Frozen = True
        tDoc.LayerManager.GetLayer("NotPrinted").PrintAble = False
        Dim tBitmap As Bitmap = Render(tDoc)
        Assert.False(InkAt(tBitmap, tDoc, 55, 50))
        Assert.True(InkAt(tBitmap, tDoc, 105, 50))
        tDoc.IsPrinting = True
        Assert.False(InkAt(Render(tDoc), tDoc, 105, 50))
    End Sub

    <Fact>
    Public Sub ExternalFunctionsDrawUnderAndOverTheObjects()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddCircle("C", New TORTERIOPoint(100, 75), 5)
        Dim tOrder As New List(Of String)
        ' The function registered as "DRAW_UNDER_Paper" with 1 runs before the objects, so its
        ' yellow fill does not cover the circle; "Marks" runs after them.
        tDoc.SetExternalDrawObjectsDelegate("DRAW_UNDER_Paper", Sub(s, e)
                                                                    tOrder.Add("under")
                                                                    e.Graphics.Clear(Color.Yellow)
                                                                End Sub, 1)
        tDoc.SetExternalDrawObjectsDelegate("Marks", Sub(s, e) tOrder.Add("over"))
        Dim tBitmap As Bitmap = Render(tDoc)
        Assert.Equal(New String() {"under", "over"}, tOrder.ToArray())
        Assert.Equal(Color.Yellow.ToArgb(), tBitmap.GetPixel(10, 10).ToArgb())
        Assert.True(InkAt(tBitmap, tDoc, 105, 75))
        ' Nothing removes the entry; External draws only the functions.
        tDoc.SetExternalDrawObjectsDelegate("Marks", Nothing)
        tDoc.DrawRange = ISHGDocument.DrawRangesEnum.External
        tOrder.Clear()
        tBitmap = Render(tDoc)
        Assert.Equal(New String() {"under"}, tOrder.ToArray())
        ' With DrawRange External, the circle's own point stays yellow because the circle is no
        ' longer drawn.
        Assert.Equal(Color.Yellow.ToArgb(), tBitmap.GetPixel(CInt(tDoc.TransformPoint(New TORTERIOPoint(105, 75)).X), CInt(tDoc.TransformPoint(New TORTERIOPoint(105, 75)).Y)).ToArgb())
    End Sub

    <Fact>
    Public Sub GripsGridPrintFrameAndForceRedrawAreDrawn()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddCircle("C", New TORTERIOPoint(100, 75), 5).AttachedObjects = "c"
        ' Clicking the circle selects it, so its grips are drawn. The centre (100, 75) maps to
        ' (400, 300) plus the (1, 1.8) offset, which gives pixel (401, 301).
        ClickAt(tDoc, 100, 75)
        ' A print frame of 100 by 50 centred on (100, 75) runs from (50, 50) to (150, 100), and
        ' (50, 75) lies on its left edge.
        tDoc.PrintRectWidth = 100
        tDoc.PrintRectHeight = 50
        Dim tBitmap As New Bitmap(800, 600)
        Using tG As Graphics = Graphics.FromImage(tBitmap)
            tG.Clear(Color.White)
            tDoc.Draw(tG, True, True)
            ' The grip at the centre is blue, the print frame from (50, 50) to (150, 100) dark blue.
            Assert.Equal(Color.Blue.ToArgb(), tBitmap.GetPixel(401, 301).ToArgb())
            Assert.True(InkAt(tBitmap, tDoc, 50, 75))
            tG.Clear(Color.White)
            ' After the clear, the grip pixel is blue again, so ForceRedraw has drawn onto this
            ' bitmap.
            tDoc.ForceRedraw()
            Assert.Equal(Color.Blue.ToArgb(), tBitmap.GetPixel(401, 301).ToArgb())
            Assert.Equal(ISHGDocument.BufferImageStateEnum.NULL_DueOverlapped, tDoc.BufferImageState)

            tG.Clear(Color.White)
            tDoc.SnapMode = ISHGDocument.SnapModeEnum.Grid
            tDoc.GridSpacing = 10
            tDoc.DrawGrid(tG)
            ' With spacing 10, the grid line at x = 10 passes through the point checked.
            Assert.True(InkAt(tBitmap, tDoc, 10, 7))
            tG.Clear(Color.White)
            tDoc.GridMinSpacing = 20
            tDoc.GridMaxSpacing = 100
            tDoc.DrawGridV1(tG)
            Assert.NotEqual(Color.White.ToArgb(), tBitmap.GetPixel(40, 40).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ViewRotationTurnsTheDrawingAboutTheClipCentre()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddLine("L", New TORTERIOPoint(110, 75), New TORTERIOPoint(130, 75))
        ' The clip rectangle's centre maps back to CAD (100, 75), so a half turn takes x = 110 to
        ' 90 and x = 130 to 70. Ink is therefore expected at 80, and none at 120.
        tDoc.ClipRect = New TORTERIOPoint() {New TORTERIOPoint(0, 600), New TORTERIOPoint(800, 0)}
        tDoc.Rotation = System.Math.PI
        Dim tBitmap As Bitmap = Render(tDoc)
        ' With the view turned, the small offset TransformPoint adds changes sign, so the line is
        ' looked for half a unit lower.
        Assert.True(InkAt(tBitmap, tDoc, 80, 74.5))
        Assert.False(InkAt(tBitmap, tDoc, 120, 74.5))
    End Sub

    <Fact>
    Public Sub BrushManagerLivesFromInitToDestroy()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.InitBrushManager()
        Dim tManager As BrushManager = tDoc.BrushManager
        ' A second InitBrushManager keeps the existing manager. Its pens follow later changes to
        ' the layer width and the element colour.
        tDoc.InitBrushManager()
        Assert.Same(tManager, tDoc.BrushManager)
        Dim tCircle As ISHGCircle = tDoc.AddCircle("C", New TORTERIOPoint(1, 1), 1)
        tDoc.LayerManager.CurrentLayer.LineWidth = 3
        Assert.Equal(3, tManager.GetPenForElement(tCircle).Width)
        tCircle.ColorInt = Color.Red.ToArgb()
        Assert.Equal(Color.Red.ToArgb(), tManager.GetPenForElement(tCircle).Color.ToArgb())
        tDoc.DestryBrushManager()
        Assert.Null(tDoc.BrushManager)
    End Sub

    <Fact>
    Public Sub WindowNotAmongTheMainWindowsChildrenCountsAsOverlapped()
        Dim tDoc As ISHGDocument = NewDocument()
        Assert.True(tDoc.IsWindowOverlapped(New IntPtr(5)))
    End Sub

    <Fact>
    Public Sub NativeTextRendererTakesTheDpiAndHandsTheHdcBack()
        Using tBitmap As New Bitmap(200, 100), tG As Graphics = Graphics.FromImage(tBitmap)
            ' The renderer is disposed inside the Graphics block; while it still held the HDC,
            ' GDI+ would refuse to draw with tG.
            Using tRenderer As New NativeTextRenderer(tG, False)
                Assert.Equal(1, tRenderer.DpiScale, 3)
            End Using
            ' Dispose handed the HDC back, so GDI+ can draw again.
            tG.Clear(Color.White)
        End Using
    End Sub

End Class
