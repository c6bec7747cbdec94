' Renders the document's graph objects onto a GDI+ surface and handles the screen-side work around
' that rendering: the display scale, an optional bitmap snapshot of the surface, a background grid
' and Win32 window-overlap checks. Draw is the central path. When the viewport corners change it
' refreshes the snapshot and paints it onto a copy. It then draws the under-layer external
' callbacks, the graph objects, group-instance text, grip and snap points, the grid and the
' remaining callbacks, and finally copies the result to pGraphics. The methods share state through
' fields: pGraphics, pLLCad/pURCad and their previous copies, pBufferImage with pBufferImageState,
' and BrushManager, which Draw recreates at its start and clears at its end. The window helpers
' walk the child windows of pMainHWND and build a clip region, while CreateBufferImage asks
' WindowOverlappedHelper whether the control is covered before it takes a snapshot.
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOObjectLibrary
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports System.Windows.Forms

Namespace TORTERIODocuments

    Partial Public Class ISHGDocument
        Implements System.Runtime.Serialization.ISerializable
        Implements System.Runtime.Serialization.IDeserializationCallback
        Implements IObjectSyncInfo

#Region "TORTERIO2DControl_Interface"

        ''' <summary>
        ''' Returns the viewport's screen corners as a two-element array, with lower-left at index 0
        ''' and upper-right at index 1.
        ''' </summary>
        Function GetViewPortScreen() As PointF()
            Dim tPointF(1) As PointF
            tPointF.SetValue(pLLScreen, 0)
            tPointF.SetValue(pURScreen, 1)
            GetViewPortScreen = tPointF
        End Function

#End Region

#Region "DisplayScale"

        Private Sub CalculateDisplayScale()

            If pMainHWND <> System.IntPtr.Zero Then
                Dim g As Graphics = Control.FromHandle(pMainHWND).CreateGraphics
                Dim hdc As IntPtr = g.GetHdc()
                ' GetDeviceCaps indices 4, 6, 8 and 10 are the Win32 HORZSIZE and VERTSIZE queries
                ' (physical size in millimetres) and the HORZRES and VERTRES queries (size in
                ' pixels).
                Dim HorzSize As Integer = Win32.GDI.GetDeviceCaps(hdc, 4)
                Dim VertSize As Integer = Win32.GDI.GetDeviceCaps(hdc, 6)
                Dim HorzScreenRes As Integer = Win32.GDI.GetDeviceCaps(hdc, 8)
                Dim VertScreenRes As Integer = Win32.GDI.GetDeviceCaps(hdc, 10)
                ' GetHdc locks the Graphics until ReleaseHdc, so the handle is released before the
                ' Graphics is disposed.
                g.ReleaseHdc(hdc)
                g.Dispose()

                ' relDisplaySize is the on-screen length in metres of one drawing unit.
                ' Millimetres divided by 1000 give metres, dividing by pixels gives metres per
                ' pixel, and that is multiplied by the screen distance TransformDist2d gives for
                ' one unit. Example: 520 mm over 1920 px with 10 px per unit gives 0.52/1920*10 ≈
                ' 0.002708, so pDisplayScale ≈ 369.
                Dim tDist2d As Double = TransformDist2d(1)
                Dim relDisplaySize As Double = (HorzSize / 1000) / HorzScreenRes * tDist2d
                ' A zero or negative size yields a scale of 0 instead of a division by zero; 0 is
                ' also the result when no main window handle is set.
                If relDisplaySize > 0 Then
                    pDisplayScale = 1 / relDisplaySize
                Else
                    pDisplayScale = 0.0#
                End If

            Else
                pDisplayScale = 0.0#
            End If

            ' Subscribers are told of every recalculation, even a result of 0, except while
            ' printing.
            If Not IsPrinting Then
                NotifyDisplayScaleChangedSubscribers(EventArgs.Empty)
            End If

        End Sub


#End Region

#Region "Draw_Document"

        ''' <summary>Forces a complete redraw on the next Draw cycle</summary>
        Public Sub ForceRedraw()
            ' Dropping the bitmap and setting its state to NULL makes the next Draw take a fresh
            ' snapshot. The redraw is skipped until both viewport corners exist, and any exception
            ' it throws is swallowed.
            Try
                pBufferImage = Nothing
                pBufferImageState = BufferImageStateEnum.NULL
                If pURCad IsNot Nothing AndAlso pLLCad IsNot Nothing Then
                    Draw()
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Renders one frame. Without a snapshot it draws straight onto pGraphics; with one it
        ''' draws onto a clone of the snapshot, which is copied to pGraphics at the end. pLLCad and
        ''' pURCad must be set before calling, because the viewport size is taken from them before
        ''' any check.
        ''' </summary>
        Public Sub Draw(Optional redraw As Boolean = True, Optional withoutBuffer As Boolean = False)
            Dim ViewPortCADSize As PointF = New PointF(pURCad.X - pLLCad.X, pURCad.Y - pLLCad.Y) 'Maße des ViewPorts

            ' Draw always creates its own BrushManager and sets it to Nothing at the end, so one
            ' made by InitBrushManager is disposed and does not outlast a Draw.
            DestryBrushManager()
            ' A fresh BrushManager for this frame; it is disposed and cleared at the end of Draw,
            ' also when the guard below skips all drawing.
            Me.BrushManager = New BrushManager(Me)
            'Überprüfung, ob BufferImage mit aktuellen Zoom/Pan-Werten erstellt wurde und ggf. neu kalkulieren
            If pShuttingDown = False AndAlso pSuspended = False AndAlso pGraphics IsNot Nothing AndAlso pGraphObjects IsNot Nothing Then
                ' withoutBuffer discards any snapshot, so this frame, and later ones until a
                ' snapshot is taken again, draw directly onto the target surface.
                If withoutBuffer = True Then
                    pBufferImage = Nothing
                    pBufferImageState = BufferImageStateEnum.NULL
                Else
                    ' A snapshot is retaken only when none exists, no earlier viewport was
                    ' recorded, or any of the four corner coordinates moved, so every pan or zoom
                    ' invalidates it.
                    If pBufferImage Is Nothing OrElse pOldLLCad Is Nothing OrElse _
                        (pOldLLCad.X <> pLLCad.X Or pOldLLCad.Y <> pLLCad.Y Or pOldURCad.X <> pURCad.X Or _
                        pOldURCad.Y <> pURCad.Y) Then
                        ' Copies are stored rather than the live corner objects, so later changes
                        ' to pLLCad/pURCad show up as a difference on the next call.
                        pOldLLCad = New TORTERIOPoint(pLLCad.X, pLLCad.Y)
                        pOldURCad = New TORTERIOPoint(pURCad.X, pURCad.Y)
                        If withoutBuffer = False Then
                            pBufferImageState = BufferImageStateEnum.SHOULDBECREATED
                            ' CreateBufferImage copies whatever pGraphics currently shows. If it
                            ' refuses because the screen is too large, the state stays
                            ' SHOULDBECREATED and pBufferImage keeps its previous value.
                            CreateBufferImage()
                        End If
                    End If
                End If

                If pGraphics IsNot Nothing Then
                    Dim ob As Graphics

                    ' Drawing goes onto a clone, so the snapshot itself stays untouched and is
                    ' reused by later frames at the same viewport.
                    Dim tempBM As Bitmap = CType(If(pBufferImage IsNot Nothing, pBufferImage.Clone, Nothing), Bitmap)

                    ob = pGraphics

                    If tempBM IsNot Nothing Then
                        ob = Graphics.FromImage(tempBM)
                    End If


                    If ob Is Nothing Then Throw New InvalidOperationException("BeldeTo Drawing Device is Nothing.")

                    ' The snapshot is the frame's background. Without one, the contents of pBufGfx
                    ' are copied in with BitBlt at the screen size; with neither, the frame is
                    ' drawn over whatever ob already holds.
                    If pBufferImage IsNot Nothing Then
                        'Bild aus Buffer einfügen und aktualisieren

                        ob.DrawImageUnscaled(pBufferImage, 0, 0)
                    Else
                        If pBufGfx IsNot Nothing Then
                            Dim hdcDest As IntPtr = ob.GetHdc
                            Dim hdcSrc As IntPtr = pBufGfx.Graphics.GetHdc

                            BitBlt(hdcDest, 0, 0, CInt(pScreenWidth), CInt(pScreenHeight), hdcSrc, 0, 0, BLTROP)

                            ob.ReleaseHdc(hdcDest)
                            pBufGfx.Graphics.ReleaseHdc(hdcSrc)
                        End If
                    End If
                    ' A clip rectangle with at least two corners supplies the rotation centre, its
                    ' midpoint. Example: corners (0,100) and (200,0) give a centre of (100,50).
                    If ClipRect IsNot Nothing AndAlso ClipRect.Length > 1 AndAlso ClipRect(0) IsNot Nothing Then
                        Dim tPointFArray(1) As PointF
                        tPointFArray(0) = New PointF(ClipRect(0).X, ClipRect(0).Y)
                        tPointFArray(1) = New PointF(ClipRect(1).X, ClipRect(1).Y)

                        Dim tRectangleF As New RectangleF(tPointFArray(0).X, tPointFArray(1).Y, _
                                                tPointFArray(1).X - tPointFArray(0).X, _
                                                tPointFArray(0).Y - tPointFArray(1).Y)
                        RotationNullPoint = New TORTERIOPoint(ClipRect(0).X + (ClipRect(1).X - ClipRect(0).X) / 2, ClipRect(1).Y + (ClipRect(0).Y - ClipRect(1).Y) / 2)

                        Dim trMatrix As New Drawing2D.Matrix
                        If Rotation <> 0.0 Then
                            ' Rotation is in radians: dividing by 2π and multiplying by 360 gives
                            ' degrees, and the sign is inverted. Example: π/2 becomes -90°. The
                            ' transform is set only when Rotation is non-zero.
                            trMatrix.RotateAt(-(Rotation / (System.Math.PI * 2)) * 360, RotationNullPoint.ToPointF)
                            ob.Transform = trMatrix
                        End If
                    Else
                        ' Without a clip rectangle the rotation is cleared. Assigning Nothing to a
                        ' Double gives 0, so DrawGrid and later frames draw unrotated.
                        Rotation = Nothing
                        RotationNullPoint = Nothing
                    End If


                    'reset Extends of all Groups before Drawing
                    For I As Integer = 0 To CType(GraphObjects, ArrayList).Count - 1
                        ' Each object without a document gets this one attached. Polylines on
                        ' non-frozen layers regenerate their measuring objects on every frame,
                        ' before the sorting and drawing below.
                        If CType(GraphObjects(I), TORTERIOGraphObjects.ISHGBase).Document Is Nothing Then
                            CType(GraphObjects(I), TORTERIOGraphObjects.ISHGBase).Document = Me
                        End If
                        If TypeOf GraphObjects(I) Is TORTERIOGraphObjects.ISHGPolyLine Then
                            If Not CType(GraphObjects(I), TORTERIOGraphObjects.ISHGBase).Layer.Frozen Then
                                'und erzeuge bitte die Messobjekte der PolyLines
                                CType(GraphObjects(I), TORTERIOGraphObjects.ISHGPolyLine).GenerateMeasuringObjects(False, False, False)
                            End If
                        End If
                    Next
                    'Nach DrawOrder sortiern
                    Me.pGraphObjects.Sorted = False
                    ' The collection is marked unsorted and then sorted with pDrawOrderSorter2;
                    ' list position decides which objects paint over which.
                    Me.pGraphObjects.Sort(pDrawOrderSorter2)
                    'Externe unter-Objekte zeichen

                    Try
                        ' External callbacks run in two passes split by key name; keys containing
                        ' DRAW_UNDER_ run here, beneath the graph objects. They run only when
                        ' pDrawRange is External or GraphicsAndExternal. The Try wraps the whole
                        ' loop, so an exception from one callback silently ends this pass.
                        If pExternalDrawFunctions.Count > 0 AndAlso (pDrawRange = ISHGDocument.DrawRangesEnum.External Or pDrawRange = ISHGDocument.DrawRangesEnum.GraphicsAndExternal) Then
                            ' Keys are copied out and sorted, so callbacks run in alphabetical key
                            ' order rather than in dictionary order.
                            Dim tKeys(pExternalDrawFunctions.Keys.Count - 1) As String
                            pExternalDrawFunctions.Keys.CopyTo(tKeys, 0)
                            Array.Sort(tKeys)
                            For Each tKey As String In tKeys
                                If tKey.Contains("DRAW_UNDER_") Then
                                    pExternalDrawFunctions.Item(tKey).Invoke(Me, New ExternalDrawObjectsEventArgs(ob, pOverlayDrawMode))
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try


                    If pDrawRange = ISHGDocument.DrawRangesEnum.Graphics OrElse pDrawRange = ISHGDocument.DrawRangesEnum.GraphicsAndExternal Then
                        ' SuspendAE and ResumeAE bracket the object drawing on both the document
                        ' and the LayerManager; each Suspend here pairs with a Resume below.
                        SuspendAE()
                        LayerManager.SuspendAE()

                        'Zeichnen 
                        Dim tDrawableObjects As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList = Nothing
                        Dim tGroupInstances As New List(Of ISHGGroupInstance)

                        ' A non-empty pDrawableObjects is drawn instead of the full object list.
                        If CType(Me.pDrawableObjects, ArrayList).Count > 0 Then
                            tDrawableObjects = Me.pDrawableObjects
                        Else
                            tDrawableObjects = pGraphObjects
                        End If

                        For Each tIshgBase As ISHGBase In tDrawableObjects
                            ' Objects with no layer or on a frozen layer are skipped. When
                            ' printing, only layers marked PrintAble are drawn; on screen every
                            ' unfrozen layer is drawn. AndAlso binds tighter than OrElse, so the
                            ' test reads (printing and printable) or not printing.
                            If tIshgBase.Layer IsNot Nothing AndAlso Not tIshgBase.Layer.Frozen Then
                                If IsPrinting AndAlso tIshgBase.Layer.PrintAble OrElse Not IsPrinting Then
                                    ' With DrawText set, group instances whose block definition
                                    ' exists and whose extents compute without error are
                                    ' collected. Their shapes are drawn now, but their text waits
                                    ' for the pass below.
                                    If DrawText AndAlso tIshgBase.GraphObjectType = GraphObjectType.GroupInstance _
                                    AndAlso GeomGroupDefinitions.ContainsKey(tIshgBase.BlockName) Then
                                        Dim tGroupInstance As ISHGGroupInstance = DirectCast(tIshgBase, ISHGGroupInstance)
                                        If Not tGroupInstance.ExtendError() Then
                                            tGroupInstances.Add(tGroupInstance)
                                        End If

                                    End If
                                    tIshgBase.Draw(ob)
                                End If

                            End If
                        Next

                        'neu text
                        If tGroupInstances.Count > 0 Then
                            ' All collected text is drawn in one pass after every object, through
                            ' a single NativeTextRenderer, so it lies above the geometry; Using
                            ' disposes the renderer.
                            Using Renderer As New NativeTextRenderer(ob, IsPrinting)
                                For Each item In tGroupInstances
                                    item.DrawTextParts(Renderer)
                                Next
                            End Using
                        End If

                        ' Grip points and then the nearest snap point are drawn after the objects,
                        ' so they sit on top.
                        For Each tISHGGripPoint As ISHGGripPoint In pGripPoints
                            tISHGGripPoint.Draw(ob)
                        Next

                        'Debug SnapPoint Draw  werden in Grip Point Liste der den Fläche liegt aufgenommen
                        Dim tNearestSP As ISHGSnapPoint = Me.GetNearestSnapPoint
                        If tNearestSP IsNot Nothing Then
                            tNearestSP.Draw(ob)
                        End If

                        ' SnapMode is a flag set; the grid is drawn only when its Grid bit is on.
                        If (SnapMode And SnapModeEnum.Grid) = SnapModeEnum.Grid Then
                            DrawGrid(ob)
                        End If
                        ResumeAE()
                        LayerManager.ResumeAE()
                    End If

                    Try
                        If pExternalDrawFunctions.Count > 0 AndAlso (pDrawRange = ISHGDocument.DrawRangesEnum.External Or pDrawRange = ISHGDocument.DrawRangesEnum.GraphicsAndExternal) Then
                            Dim tKeys(pExternalDrawFunctions.Keys.Count - 1) As String
                            pExternalDrawFunctions.Keys.CopyTo(tKeys, 0)
                            Array.Sort(tKeys)
                            For Each tKey As String In tKeys
                                If Not tKey.Contains("DRAW_UNDER_") Then
                                    pExternalDrawFunctions.Item(tKey).Invoke(Me, New ExternalDrawObjectsEventArgs(ob, pOverlayDrawMode))
                                End If
                            Next
                        End If
                    Catch ex As Exception

                    End Try

                    '------------------------------------------------------------------------------------------------------------

                    ob.ResetTransform()
                    ' With transform and clip reset, the print frame and the final copy work in
                    ' plain unrotated screen coordinates.
                    ob.ResetClip()

                    'für GRafikausgabe Druckrahmen zeichen
                    If Not m_IsPrinting AndAlso m_PrintRectHeight > 0 AndAlso m_PrintRectWidth > 0 Then
                        ' The print frame, shown only when not printing, is an m_PrintRectWidth by
                        ' m_PrintRectHeight rectangle in drawing units, centred on the viewport.
                        ' Example: viewport (0,0)-(100,60) with a 40 by 20 frame gives left 30 and
                        ' top 20. The fifth point repeats the first to close the outline.
                        Dim tRect As RectangleF = New RectangleF(CSng(((pURCad.X + pLLCad.X) / 2) - (m_PrintRectWidth / 2)), _
                                                                 CSng(((pURCad.Y + pLLCad.Y) / 2) - (m_PrintRectHeight / 2)), _
                                                                 CSng(m_PrintRectWidth), _
                                                                 CSng(m_PrintRectHeight))
                        ' An upper bound of 4 allocates five elements, indices 0 to 4.
                        Dim tPoly() As TORTERIOPoint = New TORTERIOPoint(4) {}

                        tPoly(0) = New TORTERIOPoint(tRect.Left, tRect.Bottom)
                        tPoly(1) = New TORTERIOPoint(tRect.Right, tRect.Bottom)
                        tPoly(2) = New TORTERIOPoint(tRect.Right, tRect.Top)
                        tPoly(3) = New TORTERIOPoint(tRect.Left, tRect.Top)
                        tPoly(4) = New TORTERIOPoint(tRect.Left, tRect.Bottom)

                        Dim tPen As System.Drawing.Pen = New System.Drawing.Pen(Color.DarkBlue, 5)
                        ob.DrawPolygon(tPen, Me.TransformPoints(tPoly))
                        tPen.Dispose()
                    End If


                    ' GetHbitmap creates a separate GDI bitmap, which is freed with DeleteObject
                    ' once the memory DC that holds it selected is freed with DeleteDC. ob and
                    ' tempBM are disposed only here, because without a buffer ob is the caller's
                    ' pGraphics.
                    If tempBM IsNot Nothing Then
                        ' The finished frame reaches the real surface through a memory DC. The GDI
                        ' bitmap is selected into a DC compatible with pGraphics, and BitBlt
                        ' copies it at the bitmap's size.
                        Dim hBitmap As IntPtr = tempBM.GetHbitmap
                        Dim hdcDest As IntPtr = pGraphics.GetHdc
                        Dim hdcSrc As IntPtr = BeldeTo.Win32.GDI.CreateCompatibleDC(hdcDest)
                        BeldeTo.Win32.GDI.SelectObject(hdcSrc, hBitmap)
                        BitBlt(hdcDest, 0, 0, tempBM.Width, tempBM.Height, hdcSrc, 0, 0, BLTROP)
                        BeldeTo.Win32.GDI.DeleteDC(hdcSrc)
                        BeldeTo.Win32.GDI.DeleteObject(hBitmap)
                        pGraphics.ReleaseHdc(hdcDest)
                        ob.Dispose()
                        tempBM.Dispose()
                    End If

                End If
            End If
            ' Disposed even when drawing was skipped; a later InitBrushManager creates a new one.
            Me.BrushManager.Dispose()
            Me.BrushManager = Nothing
        End Sub

        ''' <summary>
        ''' pGraphics stays set after this call, so later calls to the parameterless Draw target the
        ''' same Graphics.
        ''' </summary>
        Public Sub Draw(ByVal Graph As Graphics, Optional Redraw As Boolean = True, Optional withoutBuffer As Boolean = False)
            pGraphics = Graph
            Draw(Redraw, withoutBuffer)
        End Sub

#Region "BrushManager"
        ''' <summary>Create a new BrushManager</summary><remarks>Run this before draw or other brush methods</remarks>
        Public Sub InitBrushManager()
            'SubDraws can create a nested BrushManager. for this reason check if there is already a brushmanger.
            If Me.BrushManager Is Nothing Then Me.BrushManager = New BrushManager(Me)
        End Sub

        ''' <summary>Dispose BrushManger and remove all Ressources.</summary><remarks>Run this after draw or other brush methods</remarks>
        Public Sub DestryBrushManager()
            ' Does nothing when no BrushManager exists, which lets Draw call it at the start of
            ' every frame.
            If Me.BrushManager IsNot Nothing Then
                Me.BrushManager.Dispose()
                Me.BrushManager = Nothing
            End If

        End Sub
#End Region
#End Region

#Region "Grid"

#Region "Hilfmethoden"

        Public Property GridBasePoint As TORTERIOPoint
            Get
                ' Created lazily at the origin so reads never return Nothing; assigning Nothing
                ' just makes the next read create a fresh origin point.
                If m_GridBasePoint Is Nothing Then
                    m_GridBasePoint = New TORTERIOPoint(0, 0)
                End If
                Return m_GridBasePoint
            End Get
            Set(value As TORTERIOPoint)
                m_GridBasePoint = value
            End Set
        End Property

#End Region

#Region "Properties"
        ''' <summary>Mindestabstand der Linien (in Pixel)</summary>
        Public Property GridMinSpacing() As Integer
            Get
                Return _GridMinSpacing
            End Get
            Set(ByVal value As Integer)
                _GridMinSpacing = value
            End Set
        End Property

        ''' <summary>Maximalabstand der Linien (in Pixel)</summary>
        Public Property GridMaxSpacing() As Integer
            Get
                Return _GridMaxSpacing
            End Get
            Set(ByVal value As Integer)
                _GridMaxSpacing = value
            End Set
        End Property

        ''' <summary>Abstand des Rasters (in Zeichnungseinheiten)</summary>
        Public Property GridSpacing() As Double
            Get
                Return _GridSpacing
            End Get
            Set(ByVal value As Double)
                _GridSpacing = value
            End Set
        End Property

        Private ReadOnly Property GridPen() As Pen
            Get
                ' Created once as black at alpha 50 and reused for every grid line.
                If m_GridPen Is Nothing Then
                    m_GridPen = New Pen(Color.FromArgb(50, 0, 0, 0))
                End If
                Return m_GridPen
            End Get
        End Property
#End Region

        ''' <summary>Zeichnet das Raster auf das Document</summary>
        Public Sub DrawGrid(ByVal g As System.Drawing.Graphics)

            ' Draws grid lines in drawing units, GridSpacing apart, across the viewport widened by
            ' 100 units on each side, with each end point transformed to the screen.
            Dim BackupTransform As System.Drawing.Drawing2D.Matrix = Nothing

            ''Der Ursprungspunkt des Grid's (dieser ist der Punkt P1 des ersten gezeichneten Objekts oder der Punkt(0;0)
            Dim GridBasePoint As New TORTERIOPoint(0, 0)
            ' Each call resets the stored base point to the origin; the lines here are laid out
            ' from the viewport bounds, not from the base point.
            Me.GridBasePoint = GridBasePoint

            'Rotation berücksichtigen: Transformationsmatrix abfragen und Koordinatenransformation anpassen
            If Rotation <> 0.0 Then
                ' When rotated, a copy of the incoming transform is kept and restored at the end,
                ' so the rotation about RotationNullPoint affects only the grid.
                Dim tmpGraphicMatrix As System.Drawing.Drawing2D.Matrix = g.Transform
                BackupTransform = g.Transform.Clone

                tmpGraphicMatrix.RotateAt(BeldeTo.Math.Math.RadToDegree(Rotation), RotationNullPoint.ToPointF)
                g.Transform = tmpGraphicMatrix
            End If

            Dim BoundingOffset As Integer = 100

            ' The bounds are converted to Integer, so the margins are whole units. fromY adds the
            ' margin to Top and toY subtracts it from Bottom, and the horizontal-line loop climbs
            ' from toY up to fromY.
            Dim fromX As Integer = ViewPortCAD.Left - BoundingOffset
            Dim toX As Integer = ViewPortCAD.Right + BoundingOffset

            Dim fromY As Integer = ViewPortCAD.Top + BoundingOffset
            Dim toY As Integer = ViewPortCAD.Bottom - BoundingOffset

            For y As Double = toY To fromY + 1 Step GridSpacing
                g.DrawLine(GridPen, Me.TransformPoint(New TORTERIOPoint(fromX, y)), Me.TransformPoint(New TORTERIOPoint(toX, y)))
            Next y

            ' Example: Left -50 and Right 50 give fromX -150 and toX 150; with spacing 10 the loop
            ' draws at -150, -140, …, 150, which is 31 vertical lines, the +1 letting the line at
            ' toX through.
            For x As Double = fromX To toX + 1 Step GridSpacing
                g.DrawLine(GridPen, Me.TransformPoint(New TORTERIOPoint(x, fromY)), Me.TransformPoint(New TORTERIOPoint(x, toY)))

            Next x

            If BackupTransform IsNot Nothing Then
                g.Transform = BackupTransform
            End If

        End Sub


        ''' <summary>
        ''' Draws a dot grid in screen pixels with ControlPaint.DrawGrid, anchored at a base point
        ''' and spaced by GridSpacing converted to pixels and clamped to
        ''' GridMinSpacing..GridMaxSpacing; the chosen anchor is kept in m_GridBasePoint for the
        ''' next call.
        ''' </summary>
        Public Sub DrawGridV1(ByVal g As System.Drawing.Graphics)

            ''Evtl- Matrix Sichern bevor reset
            Dim BackupTransform As System.Drawing.Drawing2D.Matrix = Nothing

            'Der Ursprungspunkt des Grid's (dieser ist der Punkt P1 des ersten gezeichneten Objekts oder der Punkt(0;0)
            Dim GridBasePoint As TORTERIOPoint = m_GridBasePoint
            Dim GridBasePointNotAtOrigin As Boolean = True

            'Ordentlichmachen
            If Me.SelectedObjects?.Count = 1 AndAlso CType(Me.SelectedObjects(0), ISHGBase).GraphObjectType = GraphObjectType.PolyLine Then
                ' With exactly one selected polyline, the anchor is the first corner that
                ' SortRectanglePoints returns for its points. With nothing selected it is the
                ' origin. Otherwise, including when SelectedObjects is Nothing, the anchor from
                ' the previous call is kept.
                GridBasePoint = BeldeTo.Math.Math.SortRectanglePoints(CType(Me.SelectedObjects(0), ISHGPolyLine).Points)(0)
            ElseIf Me.SelectedObjects?.Count = 0 Then
                GridBasePoint = Nothing
            End If

            If GridBasePoint Is Nothing Then
                GridBasePoint = New TORTERIOPoint(0, 0)
            End If

            ' At the origin the point is used as screen pixels; otherwise it goes
            ' through TransformPointWithRotation.
            If GridBasePoint.X = 0 AndAlso GridBasePoint.Y = 0 Then
                GridBasePointNotAtOrigin = False
            End If

            'Rotation berücksichtigen: Transformationsmatrix abfragen und Koordinatenransformation anpassen
            If Rotation <> 0.0 Then
                Dim tmpGraphicMatrix As System.Drawing.Drawing2D.Matrix = g.Transform
                BackupTransform = g.Transform.Clone

                tmpGraphicMatrix.RotateAt(BeldeTo.Math.Math.RadToDegree(Rotation), RotationNullPoint.ToPointF)
                g.Transform = tmpGraphicMatrix
            End If

            'Linien-Abstand mit der Sichtbarkeit skalieren
            Dim newGraphSpacing As Double = TransformDist2d(GridSpacing)

            'Startpunkt das Grid's
            Dim GridBasePointAsPt As PointF
            If GridBasePointNotAtOrigin Then
                GridBasePointAsPt = TransformPointWithRotation(GridBasePoint)
            Else
                GridBasePointAsPt = GridBasePoint.ToPointF
            End If

            ' Linien-Abstand begrenzen
            If newGraphSpacing < GridMinSpacing Then
                ' The minimum is applied first, so if it exceeds the maximum the maximum wins.
                ' Example: with minimum 8 and maximum 50, a converted spacing of 3 px becomes 8
                ' and 120 px becomes 50.
                newGraphSpacing = GridMinSpacing
            End If
            If newGraphSpacing > GridMaxSpacing Then
                newGraphSpacing = GridMaxSpacing
            End If

            'Aus groß = transparent nachmachen (nicth clipping makiert)
            Dim bounds As New Size(My.Computer.Screen.Bounds.Width, My.Computer.Screen.Bounds.Height)
            ' The spacing is rounded to whole pixels. The grid covers a rectangle the size of the
            ' primary screen, starting at the anchor and extending right and down.
            Dim SquareSize As New Size(CInt(newGraphSpacing), CInt(newGraphSpacing))

            'Grid erstellen (Outlook Grid erzeugen)
            ControlPaint.DrawGrid(g, New Rectangle(New Point(CType(GridBasePointAsPt.X, Integer), CType(GridBasePointAsPt.Y, Integer)), bounds), SquareSize, Color.Transparent)

            ' The anchor is stored only when none is stored yet or it differs by TORTERIOPoint's
            ' <> operator.
            If m_GridBasePoint Is Nothing OrElse m_GridBasePoint <> GridBasePoint Then
                m_GridBasePoint = GridBasePoint
            End If

            If BackupTransform IsNot Nothing Then
                g.Transform = BackupTransform
            End If

        End Sub
#End Region

#Region "BufferImage"

        'Erzeugt ein Bitmap zwischenspeicher von der Zeichnung, falls alle Voraussetzungen erfüllt sind
        Private Function CreateBufferImage() As Boolean

            ' Snapshots are refused above 1920×1080×4 = 8,294,400 pixels: 3840×2160 equals the
            ' limit and is accepted, while 4000×2200 is refused. On refusal pBufferImage and its
            ' state are left unchanged.
            If CInt(pScreenWidth * pScreenHeight) > (1920 * 1080 * 4) Then
                Return False
            End If

            'Anpassung um das Buffer Image wieder zu aktivieren
            If MainWindowIsOnTop(pMainHWND) AndAlso Not WindowOverlappedHelper.IsOverlapped(pControlHWND, pMainHWND) Then
                ' MainWindowIsOnTop returns True, so only the overlap check decides. The previous
                ' bitmap is disposed before being replaced by a 24-bit bitmap at the current
                ' screen size.
                If pBufferImage IsNot Nothing Then pBufferImage.Dispose()
                pBufferImage = New Bitmap(CInt(pScreenWidth), CInt(pScreenHeight), Imaging.PixelFormat.Format24bppRgb)

                Dim gr As Graphics = Graphics.FromImage(pBufferImage)

                Dim hdcDest As IntPtr = gr.GetHdc
                Dim hdcSrc As IntPtr = pGraphics.GetHdc

                ' BitBlt copies whatever pGraphics shows right now into the bitmap. Both HDCs are
                ' released before the Graphics is disposed.
                BitBlt(hdcDest, 0, 0, pBufferImage.Width, pBufferImage.Height, hdcSrc, 0, 0, BLTROP)

                gr.ReleaseHdc(hdcDest)
                pGraphics.ReleaseHdc(hdcSrc)
                gr.Dispose()

                pBufferImageState = BufferImageStateEnum.PRESENT
                Return True
            Else
                If pBufferImage IsNot Nothing Then pBufferImage.Dispose()
                pBufferImage = Nothing
                ' When the control is overlapped, the snapshot is dropped and the state records
                ' overlap as the reason.
                pBufferImageState = BufferImageStateEnum.NULL_DueOverlapped
                Return False
            End If

        End Function
#End Region

#Region "Overlap"

        Public Function IsWindowOverlapped(ByVal hwnd As IntPtr) As Boolean

            ' The map holds each visible window below pMainHWND that has text, keyed by handle
            ' text. Each node's Text is the nesting depth and its Tag is the screen rectangle.
            ' Building the clip region also installs it on pBufGfx.
            Dim wndList As New System.Collections.Generic.Dictionary(Of String, TreeNode)

            Dim ClipBounds As RectangleF = GetWindowRectF(pControlHWND)
            GetChildWindowList(pMainHWND, 0, wndList)
            Dim ClipRegion As Region = BuildClipRegion(wndList)

            If ClipRegion IsNot Nothing Then
                If pBufGfx IsNot Nothing AndAlso pBufGfx.Graphics IsNot Nothing Then
                    pBufGfx.Graphics.Clip = ClipRegion
                End If
                ClipRegion.Dispose()
            End If

            If wndList.ContainsKey(pControlHWND.ToString) Then
                ' The control counts as overlapped when another window at a depth from 1 up to its
                ' own depth intersects its screen rectangle; depth-0 windows are ignored. Example:
                ' a control at depth 2 partly covered by a depth-1 window gives True. A control
                ' missing from the map is reported as overlapped.
                Dim CtrlLevel As Integer = CType(Val(wndList(pControlHWND.ToString).Text), Integer)
                For Each tvNode As TreeNode In wndList.Values
                    If (Val(tvNode.Text) > 0) AndAlso (Val(tvNode.Text) <= CtrlLevel) AndAlso tvNode.Name <> pControlHWND.ToString Then
                        Dim tTagRect As RectangleF = CType(tvNode.Tag, RectangleF)
                        If tTagRect.IntersectsWith(ClipBounds) Then
                            Return True
                        End If
                    End If
                Next
            Else
                Return True
            End If

            Return False
        End Function

        ''' <summary>Erzeugt eine Clipping Region für Fenster welche auf dem Drawt Fenster liegen.</summary>
        Public Function BuildClipRegion(ByVal tChilds As Dictionary(Of String, TreeNode)) As Region
            Try

                ' The region is in control-local coordinates: the control's screen position is
                ' subtracted from every other window. Example: a control at (100,200) sized
                ' 400×300 and a window at (450,250) sized 100×100 give local (350,50), which
                ' intersects and is excluded. Any exception returns Nothing, which
                ' IsWindowOverlapped checks for.
                Dim tRectF As RectangleF = GetWindowRectF(pControlHWND)

                Dim GlobalXOffSet As Integer = CType(tRectF.X, Integer)
                Dim GlobalYOffSet As Integer = CType(tRectF.Y, Integer)
                tRectF.X = 0
                tRectF.Y = 0

                Dim tRegon As New Region(tRectF)

                If tChilds.ContainsKey(pControlHWND.ToString) Then
                    Dim CtrlLevel As Integer = CType(Val(tChilds(pControlHWND.ToString).Text), Integer)
                    For Each tvNode As TreeNode In tChilds.Values
                        Dim ngRectF As RectangleF = CType(tvNode.Tag, RectangleF)
                        ngRectF.X -= GlobalXOffSet
                        ngRectF.Y -= GlobalYOffSet
                        If (Val(tvNode.Text) > 0) AndAlso (Val(tvNode.Text) <= CtrlLevel AndAlso tvNode.Name <> pControlHWND.ToString AndAlso ngRectF.IntersectsWith(tRectF)) Then
                            Call tRegon.Exclude(ngRectF)
                        End If
                    Next
                End If

                Return tRegon

            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        Public Shared Sub GetChildWindowList(ByVal hwnd As IntPtr, ByVal level As Integer, ByVal list As Dictionary(Of String, TreeNode))

            ' GetWindow with 5 is GW_CHILD, the first child, and with 2 is GW_HWNDNEXT, the next
            ' sibling. The walk is depth-first over the whole tree and also descends into windows
            ' that were not added. Only visible windows whose title, or class name when untitled,
            ' is non-empty are added.
            Dim hWndChild As IntPtr = GetWindow(hwnd, 5UI)
            Do While hWndChild <> IntPtr.Zero
                Dim tChildWndText As String = GetWindowText(hWndChild)
                If tChildWndText <> String.Empty AndAlso IsWindowVisible(hWndChild) = True Then

                    Dim tvNode As New TreeNode(level.ToString)
                    Dim tRectF As RectangleF = GetWindowRectF(hWndChild)

                    tvNode.Tag = tRectF
                    tvNode.Name = hWndChild.ToString
                    tvNode.ImageKey = tChildWndText

                    list.Add(hWndChild.ToString, tvNode)

                End If

                Call GetChildWindowList(hWndChild, (level + 1), list)
                hWndChild = GetWindow(hWndChild, 2UI)
            Loop

        End Sub


        Public Shared Function IsChildOnTop(hwnd As IntPtr) As Boolean
            ' Walks sibling windows from GetTopWindow until it reaches hwnd or the end; the result
            ' is True in every case.
            Dim tHwndTop As IntPtr = GetTopWindow(hwnd)
            Do While (Not tHwndTop = IntPtr.Zero And Not tHwndTop = hwnd)
                GetWindowText(tHwndTop)
                tHwndTop = GetWindow(tHwndTop, 2UI)
            Loop
            Return True
        End Function


        Public Shared Function MainWindowIsOnTop(ByVal hwnd As IntPtr) As Boolean
            ' Returns True unconditionally.
            Dim tMainWndVisibleAtTopLayer As Boolean = True


            Return tMainWndVisibleAtTopLayer

        End Function

        Public Function GetOverlappingWindows(ByVal hwnd As IntPtr) As List(Of String)
            ' Delegates to WindowOverlappedHelper with the control and main window handles.
            Return WindowOverlappedHelper.GetOverlappedWindows(pControlHWND, pMainHWND)
        End Function

        Public Shared Function GetWindowText(ByVal hWnd As IntPtr) As String
            'Get the window's title.
            If hWnd.ToInt32 <= 0 Then
                Return Nothing
            End If
            Dim strTitle As String
            Dim max_length As Integer = GetWindowTextLength(hWnd)
            If max_length = 0 Then
                Dim vbClass As New System.Text.StringBuilder(2000)
                GetClassName(hWnd, vbClass, 2000)
                strTitle = vbClass.ToString
            Else
                ' The capacity is the length plus 1, leaving room for the terminating null that
                ' GetWindowText writes.
                Dim title As New System.Text.StringBuilder("", max_length + 1)
                GetWindowText(hWnd, title, title.Capacity)
                strTitle = title.ToString
            End If


            Return strTitle
        End Function

        Public Shared Function GetWindowRectF(hwnd As IntPtr) As RectangleF
            Dim tRect As RECT = New RECT()
            Call GetWindowRect(hwnd, tRect)
            ' Converts the Win32 RECT edges into an origin plus width and height, in screen
            ' coordinates.
            Return New System.Drawing.RectangleF(tRect.left, tRect.top, (tRect.right - tRect.left), tRect.bottom - tRect.top)
        End Function

        Private Function CmpVal(ByVal Val1 As Integer, ByVal Val2 As Integer, Optional ByVal Dither As Integer = 3)
            ' True when Val1 lies within Dither of Val2, inclusive. Example with the default 3: 10
            ' against 12 gives True, 10 against 14 gives False.
            If Val1 <= Val2 + Dither AndAlso Val1 >= Val2 - Dither Then
                Return True
            Else
                Return False
            End If
        End Function


        ''' <summary>Überhaupt keine IDee warum ich es so gemacht habe</summary>
        Private Sub DrawCross(ByVal g As Graphics, ByVal pnt As PointF, Optional ByVal Length As Integer = 5)
            Try
                ' Two diagonals reaching Length from pnt form a red X centred on it; drawing
                ' errors are ignored.
                g.DrawLine(Pens.Red, pnt.X - Length, pnt.Y - Length, pnt.X + Length, pnt.Y + Length)
                g.DrawLine(Pens.Red, pnt.X - Length, pnt.Y + Length, pnt.X + Length, pnt.Y - Length)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub DrawMouse(ByVal Point As Point)
            ' The static locals keep the last crosshair position and whether one was drawn,
            ' between calls.
            Static tOldPoint As New Point(0, 0)
            Dim cPoint As Point

            Static Erstmal As Boolean = True 'Von früher hängengeblieben

            cPoint = pBoundControl.PointToScreen(Point)

            ' Reversible lines invert pixels, so drawing the previous crosshair again erases it;
            ' this is skipped on the first call, when nothing was drawn. The points are screen
            ' coordinates from PointToScreen, with 15-pixel arms.
            If Not Erstmal Then ControlPaint.DrawReversibleLine(New Point(tOldPoint.X - 15, tOldPoint.Y), New Point(tOldPoint.X + 15, tOldPoint.Y), Drawing.Color.White)
            If Not Erstmal Then ControlPaint.DrawReversibleLine(New Point(tOldPoint.X, tOldPoint.Y - 15), New Point(tOldPoint.X, tOldPoint.Y + 15), Drawing.Color.White)

            ControlPaint.DrawReversibleLine(New Point(cPoint.X - 15, cPoint.Y), New Point(cPoint.X + 15, cPoint.Y), Drawing.Color.White)
            ControlPaint.DrawReversibleLine(New Point(cPoint.X, cPoint.Y - 15), New Point(cPoint.X, cPoint.Y + 15), Drawing.Color.White)

            Erstmal = False
            tOldPoint = cPoint

        End Sub

        Public Sub BeginRevFrameDraw(ByRef Point As PointF)
            ' Stores the frame's anchor in drawing coordinates and sets pDrawRevFrame.
            pRevFrameBasePoint = TransformPointCAD(Point)
            pDrawRevFrame = True
        End Sub

#End Region

#Region "Zeichenmimik"


#End Region

    End Class

End Namespace
