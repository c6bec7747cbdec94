Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Several tests here set Shared save flags on ISHGDocument, so the test that changes them resets
''' them in a Finally block; other tests that save and load would otherwise see them.
''' </summary>
Public Class DocumentTests

    <Fact>
    Public Sub NewDocumentHasListsLayerZeroAndStamps()
        ' A new document starts with empty object, selection and grip lists and with layer "0"
        ' current. Its creation stamps come from the current user and machine, and the change time
        ' starts equal to the creation time.
        Dim tDoc As New ISHGDocument()
        Assert.Empty(tDoc.GraphObjects)
        Assert.Empty(tDoc.SelectedObjects)
        Assert.Empty(tDoc.GripPoints)
        Assert.Equal("0", tDoc.LayerManager.CurrentLayer.Name)
        Assert.Equal(Environment.UserName, tDoc.CreateUser)
        Assert.Equal(Environment.MachineName, tDoc.CreateComputer)
        Assert.Equal(tDoc.CreateDateTime, tDoc.AEDateTime)
        ' DrawText comes from the settings (App.config of the tests).
        Assert.True(tDoc.DrawText)
    End Sub

    <Fact>
    Public Sub ViewportMapsCadToScreenAndBack()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tP As New TORTERIOPoint(150, 30)
        ' The expected viewport is 200 by 150 CAD units on 800 by 600 pixels, so 4 pixels per unit
        ' with screen Y growing downward. The GetViewPortCad, GetViewPortScreen, ViewPortCAD and
        ' ViewPortScreen checks at the end confirm these corners.
        Dim tScreen As PointF = tDoc.TransformPoint(tP)
        ' 800 * 150 / 200 = 600 and 600 - 600 * 30 / 150 = 480, plus the fixed offset (1, 1.8).
        Assert.Equal(601.0F, tScreen.X, 3)
        Assert.Equal(481.8F, tScreen.Y, 3)
        Dim tBack As TORTERIOPoint = tDoc.TransformPointCAD(tScreen)
        ' The ranges allow for the fixed offset being carried back: 601 / 4 = 150.25 lies 0.25
        ' above in X, and (600 - 481.8) / 4 = 29.55 lies 0.45 below in Y, both inside half a unit.
        Assert.InRange(tBack.X - 150, 0, 0.5)
        Assert.InRange(30 - tBack.Y, 0, 0.5)
        Assert.Equal(2, tDoc.TransformPoints(New TORTERIOPoint() {tP, tP}).Length)
        ' Distances scale by 4 whatever the angle: 10 units give 40 pixels at 0 and at π/2. The
        ' screen vector from (0, 0) to (40, 8) gives (10, 2) CAD units.
        Assert.Equal(40, tDoc.TransformDist2d(10), 6)
        Assert.Equal(40, tDoc.TransformDist2d(10, System.Math.PI / 2), 6)
        Dim tVector As TORTERIOPoint = tDoc.TransformDist2d(New PointF(0, 0), New PointF(40, 8))
        Assert.Equal(10, tVector.X, 6)
        Assert.Equal(2, tVector.Y, 6)
        ' RotatePoint turns the second point about the first by an angle in radians, so (1, 0)
        ' about the origin by π/2 lands at (0, 1).
        Dim tTurned As TORTERIOPoint = tDoc.RotatePoint(New TORTERIOPoint(0, 0), New TORTERIOPoint(1, 0), System.Math.PI / 2)
        Assert.Equal(1, tTurned.Y, 6)
        Assert.Equal(200, tDoc.GetViewPortCad()(1).X)
        Assert.Equal(600, tDoc.GetViewPortScreen()(1).Y)
        Assert.Equal(150, tDoc.ViewPortCAD.Top)
        Assert.Equal(800, tDoc.ViewPortScreen.Right)
    End Sub

    <Fact>
    Public Sub RotatedViewTurnsPointsAboutItsCentre()
        Dim tDoc As ISHGDocument = NewDocument()
        ' The view turn is in radians and centred on the screen point (400, 300).
        ' DisableCorrection leaves out the fixed (1, 1.8) offset, so the expected screen point is
        ' exact.
        tDoc.Rotation = System.Math.PI
        tDoc.RotationNullPoint = New TORTERIOPoint(400, 300)
        tDoc.DisableCorrection = True
        Dim tScreen As PointF = tDoc.TransformPointWithRotation(New TORTERIOPoint(150, 75))
        ' (600, 300) turned half round (400, 300) lies at (200, 300).
        Assert.Equal(200, tScreen.X, 2)
        Assert.Equal(300, tScreen.Y, 2)
        ' The clip rectangle's centre is (400, 300), the same point the forward turn used, so the
        ' reverse mapping takes (200, 300) back to (150, 75).
        tDoc.ClipRect = New TORTERIOPoint() {New TORTERIOPoint(0, 600), New TORTERIOPoint(800, 0)}
        Dim tCad As TORTERIOPoint = tDoc.TransformPointCAD_WithRotation(New PointF(200, 300))
        Assert.Equal(150, tCad.X, 6)
        Assert.Equal(75, tCad.Y, 6)
    End Sub

    <Fact>
    Public Sub DisplayScaleComesFromTheScreenMetrics()
        ' The form supplies a real window handle, which is given to the document as MainWndHandle
        ' before DisplayScale is read.
        Using tForm As New Form()
            Dim tDoc As ISHGDocument = NewDocument()
            tDoc.MainWndHandle = tForm.Handle
            ' Here 0.508 / 1920 is about 0.000265 m per pixel, and 4 pixels per unit make about
            ' 0.00106 m per CAD unit, so DisplayScale comes to about 945.
            tDoc.SetViewPortCAD(0, 0, 200, 150)
            ' The stand-in screen: 508 mm over 1920 pixels, and 4 pixels per CAD unit.
            Assert.Equal(1 / (0.508 / 1920 * 4), tDoc.DisplayScale, 6)
        End Using
    End Sub

    <Fact>
    Public Sub AddMethodsPutObjectsOnTheCurrentLayer()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tP As New TORTERIOPoint(10, 10)
        ' Empty names are accepted; each object still ends up with a name of its own, as the
        ' Distinct check after the adds shows.
        tDoc.AddLine("", tP, New TORTERIOPoint(20, 10))
        tDoc.AddHatch("", "Cross")
        tDoc.AddPolyLine("", New TORTERIOPoint() {tP, New TORTERIOPoint(20, 20)})
        tDoc.AddIcon("", tP, SystemIcons.Information)
        ' AddIcon takes an Icon, a Bitmap or a file name. A file that does not exist still adds an
        ' object, and the count of 18 includes it.
        tDoc.AddIcon("", tP, New Bitmap(4, 4))
        tDoc.AddIcon("", tP, "missing.png")
        tDoc.AddCircle("", tP, 5)
        tDoc.AddText("", tP, "a")
        Assert.Equal(2, tDoc.AddText("", tP, "b", 2).CadHeight)
        tDoc.AddEllipse("", tP, New TORTERIOPoint(5, 15), New TORTERIOPoint(15, 5))
        tDoc.AddArc("", tP, 0, 90, 5)
        tDoc.AddEllipticalArc("", tP, New TORTERIOPoint(5, 15), New TORTERIOPoint(15, 5), 0, 90)
        ' The instance of "Block" is added before any definition of that name exists, and it still
        ' counts as an object.
        tDoc.AddGroupInstance("", "Block", tP)
        tDoc.AddScriptIcon("", tP)
        tDoc.AddScriptIcon("", tP, "door")
        tDoc.AddSingleText("", tP, "c")
        tDoc.AddAttribute("", tP, "d")
        tDoc.AddView("", New Rectangle(0, 0, 10, 10), Nothing)
        Assert.Equal(18, tDoc.GraphObjects.Count)
        Assert.All(tDoc.GraphObjects.Cast(Of ISHGBase)(), Sub(o) Assert.Equal("0", o.Layer.Name))
        Assert.Equal(18, tDoc.GraphObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).Distinct().Count())

        ' AddGroupDefiniton returns the new definition, or Nothing when one of that name already
        ' exists.
        Assert.NotNull(tDoc.AddGroupDefiniton("Block"))
        Assert.Null(tDoc.AddGroupDefiniton("Block"))
        Assert.True(tDoc.GeomGroupDefinitionsContains("Block"))
    End Sub

    <Fact>
    Public Sub AddGraphObjectOnANamedLayerAndRemove()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tCircle As ISHGBase = New ISHGCircle("C", New TORTERIOPoint(1, 1), 1)
        ' Given a layer name that is not yet known, AddGraphObject creates the layer in the
        ' manager and gives the object that same layer instance.
        tDoc.AddGraphObject(tCircle, "Walls")
        Assert.Equal("Walls", tCircle.Layer.Name)
        Assert.Same(tCircle.Layer, tDoc.LayerManager.GetLayer("Walls"))
        ' A second object of the same name gets a name of its own.
        Dim tOther As ISHGBase = New ISHGCircle("C", New TORTERIOPoint(2, 2), 1)
        tDoc.AddGraphObject(tOther)
        Assert.Equal("C_1", tOther.Name)

        ' Removing by name reports whether an object was found; the second call finds none.
        Assert.True(tDoc.RemoveGraphObject("C"))
        Assert.False(tDoc.RemoveGraphObject("C"))
        ' This overload takes the variable by reference and sets it to Nothing once the object is
        ' removed.
        Assert.True(tDoc.RemoveGraphObject(tOther))
        Assert.Null(tOther)
        Assert.Empty(tDoc.GraphObjects)
    End Sub

    <Fact>
    Public Sub ItemsAsDataSetGivesElementAndLayerTables()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddCircle("C", New TORTERIOPoint(1, 2), 1)
        tDoc.AddGraphObject(New ISHGCircle("D", New TORTERIOPoint(3, 4), 1), "Walls")
        ' ItemsAsDataSet returns the element table, then the layer table. The argument is written
        ' into each element row's FileID, and the layer table holds "0" and "Walls", the first one
        ' black.
        Dim tTables() As DataTable = tDoc.ItemsAsDataSet(7)
        Assert.Equal(2, tTables(0).Rows.Count)
        Assert.Equal("ISHGCircle", tTables(0).Rows(0)("GType"))
        Assert.Equal(7, tTables(0).Rows(1)("FileID"))
        Assert.Equal("Walls", tTables(0).Rows(1)("Layer"))
        Assert.Equal(2, tTables(1).Rows.Count)
        Assert.Equal(Color.Black.ToArgb(), tTables(1).Rows(0)("Color"))
    End Sub

    ''' <summary>
    ''' The whole document goes through BinaryFormatter in memory; the stream is rewound to 0 so
    ''' Deserialize reads from the start.
    ''' </summary>
    Private Shared Function SaveAndLoad(ByVal doc As ISHGDocument) As ISHGDocument
        Using tStream As New MemoryStream()
            Dim tFormatter As New BinaryFormatter()
            tFormatter.Serialize(tStream, doc)
            tStream.Position = 0
            Return CType(tFormatter.Deserialize(tStream), ISHGDocument)
        End Using
    End Function

    <Fact>
    Public Sub SavedDocumentLoadsWithObjectsLayersViewportAndStamps()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddPolyLine("P", New TORTERIOPoint() {New TORTERIOPoint(1, 1), New TORTERIOPoint(5, 1), New TORTERIOPoint(5, 5)})
        tDoc.AddGraphObject(New ISHGCircle("C", New TORTERIOPoint(10, 10), 3), "Walls")
        tDoc.AddGroupDefiniton("Block").GeometryDefinitions.Add(New ISHGCircle("G", New TORTERIOPoint(0, 0), 1))
        tDoc.AddGroupInstance("I", "Block", New TORTERIOPoint(50, 50))
        tDoc.AddScriptIcon("S", New TORTERIOPoint(20, 20), "door")
        tDoc.AddEllipticalArc("E", New TORTERIOPoint(30, 30), New TORTERIOPoint(25, 35), New TORTERIOPoint(35, 25), 0, 90)
        tDoc.SetAEComment("saved")

        Dim tLoaded As ISHGDocument = SaveAndLoad(tDoc)

        ' Loading keeps the order in which objects were added and restores their keys, so
        ' GraphObjects("P") finds the polyline again.
        Assert.Equal(New String() {"P", "C", "I", "S", "E"}, tLoaded.GraphObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).ToArray())
        Assert.Equal(3, CType(tLoaded.GraphObjects("P"), ISHGPolyLine).Points.Length)
        ' Loaded objects point back at the loaded document and use the loaded manager's layer
        ' instances rather than holding copies of their own.
        Assert.Same(tLoaded, CType(tLoaded.GraphObjects("C"), ISHGBase).Document)
        Assert.Same(tLoaded.LayerManager.GetLayer("Walls"), CType(tLoaded.GraphObjects("C"), ISHGBase).Layer)
        Assert.Equal("door", CType(tLoaded.GraphObjects("S"), ISHGScriptIcon).ScriptName)
        Assert.Equal(50, CType(tLoaded.GraphObjects("I"), ISHGBase).X)
        Assert.True(tLoaded.GeomGroupDefinitionsContains("Block"))
        ' The viewport is saved with the document, so a CAD point maps to the same screen point
        ' after loading.
        Assert.Equal(tDoc.TransformPoint(New TORTERIOPoint(7, 7)), tLoaded.TransformPoint(New TORTERIOPoint(7, 7)))
        Assert.Equal(tDoc.CreateDateTime, tLoaded.CreateDateTime)
        Assert.Equal("saved", tLoaded.AEComment)
        Assert.Empty(tLoaded.SelectedObjects)
        ' The lists that are not saved exist again.
        tLoaded.MouseMove(New PointF(10, 10), LeftButton(), Nothing)
        Render(tLoaded).Dispose()
    End Sub

    <Fact>
    Public Sub SaveFiltersLeaveOutWhatTheyName()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AddCircle("Keep", New TORTERIOPoint(1, 1), 1)
        tDoc.AddGraphObject(New ISHGCircle("Other", New TORTERIOPoint(1, 1), 1), "Walls")
        tDoc.AddGroupDefiniton("Block")
        ' A polyline still drawn with the mouse cannot be saved.
        tDoc.BeginPolyLine("Open", New TORTERIOPoint(0, 0))
        Try
            ' Layer2Save keeps only objects on the named layer, so "Other" on "Walls" is left out.
            ISHGDocument.Layer2Save = "0"
            Dim tLoaded As ISHGDocument = SaveAndLoad(tDoc)
            Assert.Equal(New String() {"Keep"}, tLoaded.GraphObjects.Cast(Of ISHGBase)().Select(Function(o) o.Name).ToArray())
            ISHGDocument.Layer2Save = ""

            ' Together these flags leave out the objects, the group definitions and the extra
            ' layers.
            ISHGDocument.DontSaveGObj = True
            ISHGDocument.DontSaveGeomDefsObjs = True
            ISHGDocument.DontSaveInnerLayermanager = True
            tLoaded = SaveAndLoad(tDoc)
            Assert.Empty(tLoaded.GraphObjects)
            Assert.Empty(tLoaded.GeomGroupDefinitions)
            ' Only one layer is left, as in a new document.
            Assert.Equal(1, tLoaded.LayerManager.GetLayers().Count)
        Finally
            ISHGDocument.Layer2Save = ""
            ISHGDocument.DontSaveGObj = False
            ISHGDocument.DontSaveGeomDefsObjs = False
            ISHGDocument.DontSaveInnerLayermanager = False
        End Try
    End Sub

    <Fact>
    Public Sub EventHandlersAreAddedFoundAndRemoved()
        Dim tDoc As ISHGDocument = NewDocument()
        Dim tCalls As New List(Of String)
        tDoc.AddRequestRedrawHandler(Sub(s, e) tCalls.Add("redraw " & e.Reason))
        ' Each delegate is stored under a name. Its delegate type decides which Notify call
        ' reaches it, and the name is what ExistEventHandler and RemoveEventHandler look for.
        tDoc.AddEventHandler("sel", New SelectionChanged(Sub(s, e) tCalls.Add("selection " & CType(e, UICuesEventArgs).ChangeFocus.ToString())))
        tDoc.SetCommandCommitAbortEventHandler(Sub(s, e) tCalls.Add("command " & e.Command))
        tDoc.AddEventHandler("mouse", New MouseActionHandler(Sub(s, e) tCalls.Add("mouse " & e.Action.ToString())))
        tDoc.AddEventHandler("scale", New DisplayScaleChanged(Sub(s, e) tCalls.Add("scale")))
        tDoc.AddEventHandler("ifc", New IfcModelLoaded(Sub(s, e) tCalls.Add("ifc")))
        tDoc.AddEventHandler("ifcsel", New IfcSelectionChanged(Sub(s, e) tCalls.Add("ifcsel")))
        tDoc.SetToolTipRequestEventHandler(Sub(s, e) tCalls.Add("tooltip " & CStr(s)))
        Assert.True(tDoc.ExistEventHandler("sel"))

        tDoc.NotifySubscribers(RectangleF.Empty, New RequestRedrawEventArgs("test"))
        tDoc.NotifySelectionChangedSubscribers()
        tDoc.NotifyCommandCommitAbortEventSuibscribers(New CommandCommitAbortEventArgs("", "X", Nothing, Nothing, False))
        tDoc.NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(LeftButton(), EngineMouseEventArgs.MouseAction.Down))
        tDoc.NotifyDisplayScaleChangedSubscribers(EventArgs.Empty)
        tDoc.NotifyIfcModelLoadedSubscribers()
        tDoc.NotifyIfcSelectionChangedSubscribers()
        tDoc.NotifyToolTipRequestEventSubscribers("obj")
        ' Each Notify call runs its handler before returning, so tCalls keeps the call order. The
        ' selection handler gets UICuesEventArgs with ChangeFocus True.
        Assert.Equal(New String() {"redraw test", "selection True", "command X", "mouse Down", "scale", "ifc", "ifcsel", "tooltip obj"}, tCalls.ToArray())

        tCalls.Clear()
        ' DropNotifySubscribers silences redraw notifications, and removing "sel" silences
        ' selection ones, so neither call below adds an entry.
        tDoc.DropNotifySubscribers = True
        tDoc.NotifySubscribers(RectangleF.Empty)
        tDoc.RemoveEventHandler("sel")
        tDoc.NotifySelectionChangedSubscribers()
        Assert.False(tDoc.ExistEventHandler("sel"))
        Assert.Empty(tCalls)
    End Sub

    <Fact>
    Public Sub ChangeStampsFollowSuspendAndResume()
        Dim tDoc As ISHGDocument = NewDocument()
        tDoc.AEUser = "someone"
        ' While suspended, edits such as AddCircle leave the change stamp alone. After ResumeAE,
        ' SetAEInfo writes the current user again.
        tDoc.SuspendAE()
        tDoc.AddCircle("C", New TORTERIOPoint(1, 1), 1)
        Assert.Equal("someone", tDoc.AEUser)
        tDoc.ResumeAE()
        tDoc.SetAEInfo()
        Assert.Equal(Environment.UserName, tDoc.AEUser)
    End Sub

End Class
