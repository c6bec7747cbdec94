Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics

''' <summary>
''' The host's part for a drawing: a panel bound to a new document, its paint and mouse events
''' handed on, a few objects, and a menu entry per draw command.
''' </summary>
Public Class Program

    <STAThread()>
    Public Shared Sub Main()
        Application.Run(New DrawingForm())
    End Sub

End Class

Public Class DrawingForm
    Inherits Form

    Private pPanel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private pDocument As New ISHGDocument()

    Public Sub New()
        Text = "TORTERIO.BeldeTo"
        ClientSize = New Size(800, 624)
        ' The panel goes in before the menu strip, so WinForms docks the menu first and the Fill
        ' panel takes only the space left below it.
        Controls.Add(pPanel)
        Controls.Add(CommandMenu())

        ' The bound control must be set before any mouse event reaches the document, because
        ' DrawRevFrame maps points to the screen through it.
        pDocument.SetBoundControl(pPanel)
        ' All three notifications only invalidate the panel, so every redraw goes through the
        ' Paint handler below.
        pDocument.AddRequestRedrawHandler(Sub(sender, e) pPanel.Invalidate())
        pDocument.SetSelectionChangedEventhandler(Sub(sender, e) pPanel.Invalidate())
        pDocument.SetCommandCommitAbortEventHandler(Sub(sender, e) pPanel.Invalidate())
        AddHandler pPanel.Resize, AddressOf SetViewPort
        AddHandler pPanel.Paint, Sub(sender, e) pDocument.Draw(e.Graphics)
        ' MouseMove passes raw client pixels, while Down, Click and DblClick pass points converted
        ' by TransformPointCAD. Keep that difference when changing one of them.
        AddHandler pPanel.MouseMove, Sub(sender, e) pDocument.MouseMove(e.Location, e, Nothing)
        AddHandler pPanel.MouseDown, Sub(sender, e) pDocument.MouseDown(pDocument.TransformPointCAD(CType(e.Location, PointF)), e)
        AddHandler pPanel.MouseClick, Sub(sender, e) pDocument.MouseClick(pDocument.TransformPointCAD(CType(e.Location, PointF)), e, False)
        AddHandler pPanel.MouseDoubleClick, Sub(sender, e) pDocument.MouseDblClick(pDocument.TransformPointCAD(CType(e.Location, PointF)))
        ' Called once directly so both viewports exist before objects are added, not only after a
        ' later resize.
        SetViewPort(Nothing, Nothing)
        AddObjects()
    End Sub

    ''' <summary>The CAD area 0..200 wide, as high as the panel's shape asks.</summary>
    Private Sub SetViewPort(ByVal sender As Object, ByVal e As EventArgs)
        ' A zero width would make the CAD height below infinite or NaN, because Visual Basic's /
        ' divides as Double.
        If pPanel.Width = 0 Then Exit Sub
        pDocument.SetViewPortScreen(New PointF(0, 0), New PointF(pPanel.Width, pPanel.Height))
        ' The CAD width is fixed at 200 and the height follows the panel's aspect. For example, an
        ' 800 by 600 panel gives a CAD height of 200 * 600 / 800 = 150, so one CAD unit is 4
        ' pixels both ways.
        pDocument.SetViewPortCAD(0, 0, 200, 200 * pPanel.Height / pPanel.Width)
        pPanel.Invalidate()
    End Sub

    Private Sub AddObjects()
        ' The corners are in CAD units and lie inside the 0..200 area set by SetViewPort.
        Dim tRoom As ISHGPolyLine = pDocument.AddPolyLine("Room", New TORTERIOPoint() {New TORTERIOPoint(20, 20), New TORTERIOPoint(90, 20), New TORTERIOPoint(90, 70), New TORTERIOPoint(20, 70)})
        tRoom.Closed = True
        tRoom.M_Show = True
        tRoom.M_Area = True
        pDocument.AddCircle("Column", New TORTERIOPoint(130, 45), 10)
        pDocument.AddText("Title", New TORTERIOPoint(20, 100), "TORTERIO.BeldeTo").CadHeight = 6

        ' AddGroupDefiniton returns Nothing when the name is already taken, which would make the
        ' next two lines fail.
        Dim tDoor As ISHGGroupDefinition = pDocument.AddGroupDefiniton("Door")
        ' The definition's geometry is given around the origin. The instance below refers to it
        ' only by the name "Door".
        tDoor.GeometryDefinitions.Add(New ISHGLinie("Leaf", New TORTERIOPoint(0, 0), New TORTERIOPoint(0, 10)))
        tDoor.GeometryDefinitions.Add(New ISHGArc("Swing", New TORTERIOPoint(0, 0), 0, 90, 10))
        pDocument.AddGroupInstance("Door1", "Door", New TORTERIOPoint(160, 80))
        pDocument.AddScriptIcon("Sensor", New TORTERIOPoint(40, 30), "sensor")
        ' Only objects with the host's data behind them are reported by hit tests.
        For Each tObj As ISHGBase In pDocument.GraphObjects
            ' Each object's own name serves as its attached data.
            tObj.AttachedObjects = tObj.Name
        Next
    End Sub

    Private Function CommandMenu() As MenuStrip
        Dim tCommands As New ToolStripMenuItem("Befehle")
        For Each tCommand As String In New String() {
            ISHGDocument.DrawCommands.PolyLine, ISHGDocument.DrawCommands.Area, ISHGDocument.DrawCommands.FilledArea,
            ISHGDocument.DrawCommands.Mea_PolyLine, ISHGDocument.DrawCommands.Mea_Angle, ISHGDocument.DrawCommands.Mea_Area,
            ISHGDocument.DrawCommands.Mea_AreaFilled, ISHGDocument.DrawCommands.Circle, ISHGDocument.DrawCommands.FilledCircle,
            ISHGDocument.DrawCommands.Text, ISHGDocument.DrawCommands.PointId, ISHGDocument.DrawCommands.Delete,
            ISHGDocument.DrawCommands.Copy, ISHGDocument.DrawCommands.Move, ISHGDocument.DrawCommands.Commit,
            ISHGDocument.DrawCommands.Abort}
            Dim tText As String = tCommand
            ' Each item passes its command text to ExcecuteCmd with no arguments.
            tCommands.DropDownItems.Add(tText, Nothing, Sub(sender, e) pDocument.ExcecuteCmd(tText))
        Next
        tCommands.DropDownItems.Add(ISHGDocument.DrawCommands.Symbol, Nothing, Sub(sender, e) pDocument.ExcecuteCmd(ISHGDocument.DrawCommands.Symbol, New Object() {SystemIcons.Information}))
        ' "Door" must match the group definition added in AddObjects.
        tCommands.DropDownItems.Add(ISHGDocument.DrawCommands.SymbolBlock, Nothing, Sub(sender, e) pDocument.ExcecuteCmd(ISHGDocument.DrawCommands.SymbolBlock, New Object() {"Door"}))
        ' GripPoints is read when the item is clicked, not when the menu is built. Its first
        ' entry, or Nothing when it has none, is passed on.
        tCommands.DropDownItems.Add(ISHGDocument.DrawCommands.Rotate, Nothing, Sub(sender, e) pDocument.ExcecuteCmd(ISHGDocument.DrawCommands.Rotate, New Object() {pDocument.GripPoints.Cast(Of Object)().FirstOrDefault()}))
        Dim tMenu As New MenuStrip()
        tMenu.Items.Add(tCommands)
        Return tMenu
    End Function

End Class
