' Handles the document's mouse input and selection set, and converts between screen and CAD space
' for hit testing and snapping. MouseClick first reports the click to subscribers. It then either
' runs the selection and grip-move path or advances the active draw command, using pCMDActiveText,
' pCMDActiveObject, pCMDTag and pCMDTempObj as state carried across clicks. Selection changes go
' through Add2SelectedObject and RemoveSelectedObject. Begin/EndSelectTransaction bracket a batch
' so that only one selection-changed notification fires. The snap and viewport members supply the
' snapped points and the CAD extents and scale used by the transforms.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.BeldeTo.Conversions
Imports System.Drawing.Drawing2D
Imports TORTERIO.TORTERIOControls



Namespace TORTERIODocuments
Partial Public Class ISHGDocument
    Implements System.Runtime.Serialization.ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback
    Implements IObjectSyncInfo

#Region " Objekte auswählen "

#Region " Maus-Click "
    ''' <summary>
    ''' Maus-Klick
    ''' </summary>
    ''' <param name="Point"></param>
    ''' <remarks></remarks>
    Public Sub MouseClick(ByVal Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs, ByVal DeselectMode As Boolean)

        ' Subscribers hear of every click before any command handling, even when the click then
        ' takes the selection path or ends in the Catch block.
        NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(e, EngineMouseEventArgs.MouseAction.Click))

        ' hit sends a click to the selection/grip path below instead of the command switch. Delete
        ' and GripPointMove always set it. Copy and Move set it only while no tag is set, that is
        ' while objects are still being picked.
        Dim hit As Boolean = False

        ' Turning Nothing into an empty string lets ToLower run here and in the second Select
        ' without a null check.
        If pCMDActiveText Is Nothing Then pCMDActiveText = ""
        Select Case pCMDActiveText.ToLower

            Case ISHGDocument.DrawCommands.Delete.ToLower,
                 ISHGDocument.DrawCommands.GripPointMove.ToLower

                hit = True

            Case ISHGDocument.DrawCommands.Copy.ToLower,
                 ISHGDocument.DrawCommands.Move.ToLower

                If (pCMDTag Is Nothing OrElse pCMDTag.Length = 0) Then

                    hit = True

                End If

        End Select

        ' The selection path runs when no command is active or hit is set. It always ends with
        ' Exit Sub, so the command switch below is skipped.
        If Not pCMDActive OrElse hit Then
            ' This is a three-way grip flow. With no grip selected and none under the cursor, the
            ' click picks objects. If pFoundGripPoint holds a grip, a grip move starts. If a grip
            ' is already selected, this click finishes its move.
            If Me.SelectedGripPoint Is Nothing Then
                If pFoundGripPoint Is Nothing Then
                    ' The screen point is transformed before hit testing, and DeselectMode is
                    ' passed on so a click can remove objects from the selection instead of adding
                    ' them.
                    Call Me.GetGraphElementsByPoint(TransformPoint(Point), Nothing, False, DeselectMode, True, -1)
                Else
                    ' The abort clears any pending command before GripPointMove takes over
                    ' pCMDActiveObject and the selected grip.
                    Me.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
                    pCMDActiveObject = pFoundGripPoint.BaseObject
                    Me.SelectedGripPoint = pFoundGripPoint
                    ' MoveBasePoint is a new point built from the grip's X, Y and Z, so it records
                    ' where the drag started.
                    Me.SelectedGripPoint.MoveBasePoint = New TORTERIOPoint(pFoundGripPoint.X, pFoundGripPoint.Y, pFoundGripPoint.Z)
                    Me.ExcecuteCmd(ISHGDocument.DrawCommands.GripPointMove, New Object() {pFoundGripPoint})
                End If
            Else
                ' The second click commits the command, finishes the grip's move, then clears
                ' SelectedGripPoint so the next click starts a fresh pick.
                Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                Me.SelectedGripPoint.MoveEnd()
                Me.SelectedGripPoint = Nothing
            End If
            Exit Sub
        End If


        Try

            ' If a snap point lies within the default radius, the click point is replaced by its X
            ' and Y. Only two coordinates are passed to the new point.
            Dim tSP As ISHGSnapPoint = GetNearestSnapPoint()
            If Not tSP Is Nothing Then
                Point = New TORTERIOPoint(tSP.X, tSP.Y)
            End If

            Select Case pCMDActiveText.ToLower


                Case ISHGDocument.DrawCommands.Symbol.ToLower
                    ' Symbol, SymbolBlock, Text and PointId are single-click commands: each
                    ' creates its object at the (possibly snapped) point and commits at once.
                    pCMDActiveObject = Me.AddIcon("", Point, pCMDActiveArgs(0))
                    Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)

                Case ISHGDocument.DrawCommands.SymbolBlock.ToLower
                    pCMDActiveObject = Me.AddGroupInstance("", CStr(pCMDActiveArgs(0)), Point)

                    Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)


                Case ISHGDocument.DrawCommands.Text.ToLower
                    pCMDActiveObject = Me.AddText("", Point, "Text123")
                    Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)


                ' For polyline-based commands, the first click starts a polyline with
                ' BeginPolyLine and keeps it in pCMDActiveObject. Each later click appends a
                ' point. No click in this method commits these polylines.
                Case ISHGDocument.DrawCommands.PolyLine.ToLower
                    If pCMDActiveObject Is Nothing Then
                        pCMDActiveObject = Me.BeginPolyLine("", Point)
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            ' A fresh point is built here from X and Y only, whereas the filled
                            ' and measuring cases below pass Point itself.
                            mPoly.AddPoint(New TORTERIOPoint(Point.X, Point.Y))
                        End If
                    End If


                ' Area begins a closed, unfilled polyline; FilledArea below differs only in
                ' setting Filled to True.
                Case ISHGDocument.DrawCommands.Area.ToLower
                    If pCMDActiveObject Is Nothing Then
                        Dim mPoly As ISHGPolyLine
                        mPoly = Me.BeginPolyLine("", Point)
                        mPoly.Closed = True
                        mPoly.Filled = False
                        pCMDActiveObject = mPoly
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            mPoly.AddPoint(New TORTERIOPoint(Point.X, Point.Y))
                        End If
                    End If

                Case ISHGDocument.DrawCommands.FilledArea.ToLower
                    If pCMDActiveObject Is Nothing Then
                        Dim mPoly As ISHGPolyLine
                        mPoly = Me.BeginPolyLine("", Point)
                        mPoly.Closed = True
                        mPoly.Filled = True
                        pCMDActiveObject = mPoly
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            mPoly.AddPoint(Point)
                        End If
                    End If

                ' The Mea_ cases differ only in the M_ flags set on creation. Mea_PolyLine turns
                ' on single and point lengths, Mea_Angle turns on angle and point lengths, and
                ' Mea_Area and Mea_AreaFilled add the area flag on a closed outline.
                Case ISHGDocument.DrawCommands.Mea_PolyLine.ToLower
                    If pCMDActiveObject Is Nothing Then
                        Dim mPoly As ISHGPolyLine
                        mPoly = Me.BeginPolyLine("", Point)
                        mPoly.M_Show = True
                        mPoly.M_SingleLengths = True
                        mPoly.M_PointLengths = True
                        pCMDActiveObject = mPoly
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            mPoly.AddPoint(Point)
                        End If
                    End If

                Case ISHGDocument.DrawCommands.Mea_Angle.ToLower
                    If pCMDActiveObject Is Nothing Then
                        Dim mPoly As ISHGPolyLine
                        mPoly = Me.BeginPolyLine("", Point)
                        mPoly.M_Show = True
                        mPoly.M_Angle = True
                        mPoly.M_PointLengths = True
                        pCMDActiveObject = mPoly
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            mPoly.AddPoint(Point)
                        End If
                    End If

                Case ISHGDocument.DrawCommands.Mea_Area.ToLower
                    If pCMDActiveObject Is Nothing Then
                        Dim mPoly As ISHGPolyLine
                        mPoly = Me.BeginPolyLine("", Point)
                        mPoly.Closed = True
                        mPoly.Filled = False
                        mPoly.M_Show = True
                        mPoly.M_SingleLengths = True
                        mPoly.M_PointLengths = True
                        mPoly.M_Area = True
                        pCMDActiveObject = mPoly
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            mPoly.AddPoint(Point)
                        End If
                    End If

                Case ISHGDocument.DrawCommands.Mea_AreaFilled.ToLower
                    If pCMDActiveObject Is Nothing Then
                        Dim mPoly As ISHGPolyLine
                        mPoly = Me.BeginPolyLine("", Point)
                        mPoly.Closed = True
                        mPoly.Filled = True
                        mPoly.M_Show = True
                        mPoly.M_SingleLengths = True
                        mPoly.M_PointLengths = True
                        mPoly.M_Area = True
                        pCMDActiveObject = mPoly
                    Else
                        Dim mPoly As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                        If Not mPoly Is Nothing Then
                            mPoly.AddPoint(Point)
                        End If
                    End If


                ' Circles take two clicks. The first creates a circle at the point with radius 2.
                ' The second sets the radius to the 2D distance between the circle and the click,
                ' then commits. For example, a centre at (0,0) and a second click at (3,4) give
                ' radius 5.
                Case ISHGDocument.DrawCommands.Circle.ToLower
                    If pCMDActiveObject Is Nothing Then
                        pCMDActiveObject = Me.AddCircle("", Point, 2)
                    Else
                        Dim mCirc As ISHGCircle = TryCast(Me.pCMDActiveObject, ISHGCircle)
                        If Not mCirc Is Nothing Then
                            mCirc.Radius = BeldeTo.Math.GetDist2d(mCirc, Point)
                            Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                        End If
                    End If

                Case ISHGDocument.DrawCommands.FilledCircle.ToLower
                    If pCMDActiveObject Is Nothing Then
                        pCMDActiveObject = Me.AddCircle("", Point, 2)
                        ' FilledCircle sets Filled only on the creating click; its second click
                        ' behaves exactly like Circle.
                        If Not pCMDActiveObject Is Nothing Then CType(pCMDActiveObject, ISHGCircle).Filled = True

                    Else
                        Dim mCirc As ISHGCircle = TryCast(Me.pCMDActiveObject, ISHGCircle)
                        If Not mCirc Is Nothing Then
                            mCirc.Radius = BeldeTo.Math.GetDist2d(mCirc, Point)
                            Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                        End If
                    End If

                Case ISHGDocument.DrawCommands.Delete.ToLower
                    ' bewusst leer!
                Case ISHGDocument.DrawCommands.Copy.ToLower,
                     ISHGDocument.DrawCommands.Move.ToLower

                    ' Copy and Move run a tag-driven state machine. BeginCopy or BeginMove means
                    ' the first click captures the selection; InCopy or InMove means the next
                    ' click drops the objects. With an empty tag the click never reaches here,
                    ' because hit sent it to the selection path.
                    If Not pCMDTag Is Nothing Then

                        If pCMDTag = "BeginCopy" OrElse
                            pCMDTag = "BeginMove" Then

                            ' With nothing selected, the Begin tag stays as it is and the click
                            ' does nothing.
                            If pSelectedObjects.Count > 0 Then


                                ' Names are gathered first, so the deselect loop walks a separate
                                ' list rather than pSelectedObjects itself while objects are
                                ' deselected.
                                Dim tStr As New Specialized.StringCollection
                                Dim tColl As New ArrayList
                                Dim tObj As ISHGBase

                                For Each tObj In pSelectedObjects
                                    tStr.Add(tObj.Name)
                                    If pCMDActiveText.ToLower = ISHGDocument.DrawCommands.Copy.ToLower Then
                                        ' Copy works on duplicates made by tObj.Copy; Move works
                                        ' on the original instances.
                                        tColl.Add(tObj.Copy)
                                    Else
                                        tColl.Add((tObj))
                                    End If
                                Next

                                Dim tEnum As Specialized.StringEnumerator
                                tEnum = tStr.GetEnumerator
                                Do While tEnum.MoveNext
                                    ' Each original is looked up by name in pGraphObjects and
                                    ' deselected, so the selection highlight is cleared before the
                                    ' drag.
                                    CType(pGraphObjects.Item(tEnum.Current), ISHGBase).DeselectMe()
                                Loop

                                ' pCMDActiveObject becomes the list of objects to drag, and
                                ' pCMDTempObj becomes the base point of the drag. The tag moves to
                                ' the In state, and Exit Sub keeps the finishing block below from
                                ' running on the same click.
                                pCMDActiveObject = tColl
                                pCMDTempObj = Point

                                pCMDTag = IIf(pCMDActiveText.ToLower = ISHGDocument.DrawCommands.Copy.ToLower, "InCopy", "InMove")
                                Exit Sub
                            End If
                        End If

                    End If

                    If Not pCMDTag Is Nothing Then

                        If pCMDTag = "InCopy" OrElse
                            pCMDTag = "InMove" Then

                            If Not pCMDActiveObject Is Nothing Then

                                ' On the dropping click, each dragged object finishes its move
                                ' before the command commits.
                                For Each tObj As ISHGBase In pCMDActiveObject
                                    tObj.MoveEnd()
                                Next

                                Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                            End If


                    End If
                    End If


                Case ISHGDocument.DrawCommands.CopyThemeVals.ToLower
                    ' CopyThemeVals picks by point with deselect mode on.
                    Me.GetGraphElementsByPoint(Me.TransformPoint(Point), Nothing, False, True, True, -1)


                Case ISHGDocument.DrawCommands.Move.ToLower
                    If pCMDTag Is Nothing OrElse pCMDTag = String.Empty Then
                        pCMDTag = "InMove"
                        pCMDTempObj = Point
                    Else
                        If pCMDTag = "InMove" Then
                            For Each tObj As ISHGBase In pCMDActiveArgs(0)
                                tObj.MoveEnd()
                            Next
                            Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                        End If
                    End If

                Case ISHGDocument.DrawCommands.PointId.ToLower
                    ' PointId returns a copy of the point that keeps Z and Rotation, then commits.
                    pCMDActiveObject = New TORTERIOPoint(Point.X, Point.Y, Point.Z, Point.Rotation)
                    Me.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)

                Case ISHGDocument.DrawCommands.Rotate.ToLower

                    ' Under Rotate, a click confirms the rotation by pressing the open rotate
                    ' form's OK button; with no form open it does nothing.
                    If Not pRotateForm Is Nothing Then
                        pRotateForm.cmdOk.PerformClick()
                    End If

            End Select

        Catch ex As Exception
            ' Any exception during command handling aborts the active command; no error is
            ' reported.
            Me.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        End Try


    End Sub
#End Region

#Region " Maus-Down "
    ''' <summary>
    ''' Maus-Down
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MouseDown(ByVal Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' MouseDown forwards to the opened view only when the transformed point lies inside that
        ' view.
        NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(e, EngineMouseEventArgs.MouseAction.Down))


        If Not pOpenedView Is Nothing AndAlso pOpenedView.PointInObject(TORTERIOPoint.FromPointF(TransformPoint(Point))) Then
            pOpenedView.MouseDown(Point, e)
        End If

    End Sub

#End Region

#Region " Doppelt-Klick "
    ''' <summary>
    ''' Doppelt-klick mit der Maus
    ''' </summary>
    Public Sub MouseDblClick(ByVal Point As TORTERIOPoint)

        ' A double-click brings no MouseEventArgs, so one is built: left button, one click, the
        ' point's X and Y, wheel delta 0.
        NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, Point.X, Point.Y, 0, EngineMouseEventArgs.MouseAction.DblClick))

        Dim tColl As ArrayList
        Dim tView As TORTERIOGraphObjects.TORTERIOView

        If Not pOpenedView Is Nothing Then
            ' Any opened view is closed first, but pOpenedView is only replaced when a view is
            ' hit.
            pOpenedView.Opened = False
        End If
        tColl = GetGraphElementsByPoint(TransformPoint(Point), Nothing, False, True, True, -1)

        ' The GetType comparison matches only an exact TORTERIOView, and only the first hit
        ' element is checked.
        If Not tColl Is Nothing AndAlso tColl.Count > 0 AndAlso tColl(0).GetType Is GetType(TORTERIOGraphObjects.TORTERIOView) Then

            tView = CType(tColl(0), TORTERIOGraphObjects.TORTERIOView)
            ' The selection is cleared before the hit view is opened and stored as pOpenedView,
            ' then subscribers are notified with Nothing arguments.
            DeselectObjects()
            tView.Opened = True
            pOpenedView = tView

            NotifySubscribers(Nothing, Nothing)


        End If

    End Sub

#End Region

#Region " Auswahl-Fenster "
    ''' <summary>
    ''' Selektion über Auswahlrechteck
    ''' </summary>
    ''' <param name="rectCAD"></param>
    ''' <remarks></remarks>

    Public Sub MouseSelectRectangle(ByVal rectCAD() As TORTERIOPoint, ByVal deselect As Boolean)

        Try

            ' The Finally block always ends the transaction, so EndSelectTransaction sends its
            ' single notification even after an error is logged.
            BeginSelectTransaction()

            Dim tObjs As New List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase)

            ' In single-selection mode a new window selection replaces the old one; a deselecting
            ' window keeps the rest of the selection.
            If Not deselect AndAlso SelectionMode = SelectionModeEnum.SingeSelection Then
                DeselectObjects()
            End If

            For Each tObj As ISHGBase In GraphObjects
                ' Objects whose area intersects the rectangle are taken directly. Otherwise icons
                ' count if the icon lies in the area, and polylines count if their first point
                ' does. Only a PointInArea result of 1 counts.
                If tObj.AreaIntersects(rectCAD) Then
                    tObjs.Add(tObj)
                Else
                    Dim tBl As Boolean = False
                    ' The type is matched by runtime type name, so only objects whose exact type
                    ' name equals ISHGIcon or ISHGPolyLine get this fallback test.
                    Select Case CObj(tObj).GetType.Name
                        Case GetType(ISHGIcon).Name
                            tBl = PointInArea(tObj, rectCAD) = 1
                        Case GetType(ISHGPolyLine).Name
                            tBl = PointInArea(CType(tObj, ISHGPolyLine).Points(0), rectCAD) = 1
                    End Select
                    If tBl Then tObjs.Add(tObj)

                End If
            Next

            ' Hits are collected first and toggled afterwards, so selection changes happen outside
            ' the loop over GraphObjects.
            If tObjs.Count > 0 Then
                For Each tObj As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase In tObjs
                    If deselect Then
                        tObj.DeselectMe()
                    Else
                        tObj.SelectMe(True)
                    End If
                Next
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ISHGDocument), "Fehler beim wählen der Elemente mit Fenster.", ex)

        Finally
            EndSelectTransaction()

        End Try

    End Sub

#End Region

#Region " Auswahl verwalten "

    ''' <summary>
    ''' Hebt die Auswahl aller gewählten Objekte auf
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeselectObjects()

        Dim tTransactional As Boolean
        Dim tStr As Specialized.StringCollection

        If Not pSelectedObjects Is Nothing And pSelectedObjects.Count > 0 Then

            ' The method remembers whether a transaction was already open and only then opens and
            ' closes its own. A caller's transaction therefore stays open until the caller ends
            ' it, and a standalone call notifies exactly once.
            tTransactional = pSelectionTransactional
            If Not tTransactional Then
                BeginSelectTransaction()
            End If

            ' The names are snapshotted before removal; each removal passes Notify False so the
            ' transaction's end sends the single notification.
            tStr = New Specialized.StringCollection
            Dim tObj As ISHGBase

            For Each tObj In pSelectedObjects
                tStr.Add(tObj.Name)
            Next

            For Each tName As String In tStr
                ' Names that no longer resolve in pGraphObjects are skipped.
                If Not pGraphObjects.Item(tName) Is Nothing Then
                    RemoveSelectedObject(CType(pGraphObjects.Item(tName), ISHGBase), False)
                End If
            Next

            If Not tTransactional Then
                EndSelectTransaction()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Hebt die Auswahl eines Objekts auf
    ''' </summary>
    ''' <param name="Obj"></param>
    ''' <param name="Notify"></param>
    ''' <remarks></remarks>
    Public Sub DeselectObject(ByVal Obj As ISHGBase, Optional ByVal Notify As Boolean = True)

        If Not pSelectedObjects Is Nothing And pSelectedObjects.Count > 0 Then

            ' The object is resolved by name in pGraphObjects, so the instance stored there is the
            ' one removed and deselected.
            If Not pGraphObjects.Item(Obj.Name) Is Nothing Then
                RemoveSelectedObject(CType(pGraphObjects.Item(Obj.Name), ISHGBase), False)
            End If

            If Notify Then NotifySelectionChangedSubscribers()

        End If

    End Sub

    ''' <summary>
    ''' Fügt ein Objekt der Auswahl hinzu
    ''' </summary>
    ''' <param name="Obj"></param>
    ''' <param name="Notify"></param>
    ''' <param name="Multiselect"></param>
    ''' <remarks></remarks>
    Protected Friend Sub Add2SelectedObject(ByVal Obj As ISHGBase, Optional ByVal Notify As Boolean = True, Optional ByVal Multiselect As Boolean = False)

        Try

            ' In single-selection mode without Multiselect, the old selection is cleared first.
            ' Both branches add the object keyed by its Name. If Add throws, the empty Catch skips
            ' the notification.
            If pSelectMode = ISHGDocument.SelectionModeEnum.SingeSelection And Not Multiselect Then
                DeselectObjects()
                pSelectedObjects.Add(Obj, Obj.Name)
            Else
                pSelectedObjects.Add(Obj, Obj.Name)
            End If

            If Notify Then
                NotifySelectionChangedSubscribers()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Entfernt ein Objekt aus der Auswahl
    ''' </summary>
    ''' <param name="Obj"></param>
    ''' <param name="Notify"></param>
    ''' <remarks></remarks>
    Protected Friend Sub RemoveSelectedObject(ByVal Obj As ISHGBase, Optional ByVal Notify As Boolean = True)

        Try

            ' The entry is removed by name, and DeselectMe is called only if the object still
            ' reports itself selected.
            pSelectedObjects.Remove(Obj.Name)

            If Obj.Selected Then
                Obj.DeselectMe()
            End If

            If Notify Then
                NotifySelectionChangedSubscribers()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Beginnt eine Auswahl-Transaktion
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BeginSelectTransaction()
        ' The transaction is a single flag, not a count: one EndSelectTransaction closes it
        ' however many Begin calls came before.
        pSelectionTransactional = True
    End Sub

    ''' <summary>
    ''' Beendet eine Auswahl-Transaktion
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndSelectTransaction()
        pSelectionTransactional = False
        ' Ending a transaction always notifies, even when nothing in the selection changed.
        NotifySelectionChangedSubscribers()
    End Sub

#End Region

#End Region

#Region " Snap "

    ''' <summary>
    ''' Liefert den Snappoint, welcher einem gegebenen TORTERIOPoint am nächsten liegt
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNearestSnapPoint() As ISHGSnapPoint

        ' The default snap radius is the CAD-space distance between the TransformPointCAD images
        ' of (0,0) and (25,0). For example, if one unit maps to 0.5 CAD units, maxDist is 12.5.
        Return GetNearestSnapPoint(GetDist2d(TransformPointCAD(New TORTERIOPoint(0, 0)), TransformPointCAD(New TORTERIOPoint(25, 0))))

    End Function


    ''' <summary>
    ''' Liefert den Snappoint, welcher einem gegebenen TORTERIOPoint am nächsten liegt
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNearestSnapPoint(ByVal maxDist As Double) As ISHGSnapPoint

        Dim tSPList As List(Of ISHGSnapPoint)

        ' The function returns Nothing when there are no snap points or none is within range.
        GetNearestSnapPoint = Nothing
        If pSnapPoints.Count > 0 Then
            ' Points are kept only if their stored Distance is strictly below maxDist, then sorted
            ' ascending, so First is the nearest. Order By is stable, so ties go to the one
            ' earlier in pSnapPoints.
            tSPList = (From tSnapPoint As ISHGSnapPoint In pSnapPoints
                            Where tSnapPoint.Distance < maxDist
                            Order By tSnapPoint.Distance).ToList
            If tSPList Is Nothing OrElse tSPList.Count = 0 Then
                Exit Function
            End If
            Return tSPList.First
        End If

    End Function

#End Region

#Region " Viewport "

    ''' <summary>
    ''' Setzt den sichtbaren Bereich in CAD-Koordinaten
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetViewPortCAD(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)

        ' The corners are stored, then width, height and their reciprocals are cached, for example
        ' (0,0)-(200,100) gives width 200, height 100, reciprocals 0.005 and 0.01. With Double
        ' arithmetic, a zero width or height gives an infinite reciprocal rather than an
        ' exception. CalculateDisplayScale runs last so it sees the new extents.
        pLLCad = New TORTERIOPoint(x1, y1, 0)
        pURCad = New TORTERIOPoint(x2, y2, 0)
        pCADWidth = pURCad.X - pLLCad.X
        pCADHeight = pURCad.Y - pLLCad.Y
        pCADHeightRez = 1 / pCADHeight
        pCADWidthRez = 1 / pCADWidth
        CalculateDisplayScale()

    End Sub

    ''' <summary>
    ''' Setzt den sichtbaren Bereich in CAD-Koordinaten
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetViewPortCAD(ByRef LL As TORTERIOPoint, ByRef UR As TORTERIOPoint)

        ' This overload stores the passed LL and UR objects instead of building new points; the
        ' derived values are computed the same way.
        pLLCad = LL
        pURCad = UR
        pCADWidth = pURCad.X - pLLCad.X
        pCADHeight = pURCad.Y - pLLCad.Y
        pCADHeightRez = 1 / pCADHeight
        pCADWidthRez = 1 / pCADWidth
        CalculateDisplayScale()

    End Sub

    ''' <summary>
    ''' Setzt den sichtbaren Bereich in Bildschirm-Koordinaten
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetViewPortScreen(ByVal LL As System.Drawing.PointF, ByRef UR As System.Drawing.PointF)

        pLLScreen = LL
        pURScreen = UR
        ' The screen extents are cached as width and height only; unlike the CAD overloads, no
        ' reciprocals are kept here.
        pScreenWidth = pURScreen.X - pLLScreen.X
        pScreenHeight = pURScreen.Y - pLLScreen.Y
        CalculateDisplayScale()

    End Sub

    ''' <summary>
    ''' Liefert den sichtbaren Bereich in CAD-Koordinaten
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetViewPortCad() As TORTERIOPoint()

        ' Declaring tPoints(1) gives two slots: index 0 holds the lower-left corner and index 1
        ' the upper-right corner.
        Dim tPoints(1) As TORTERIOPoint
        tPoints.SetValue(pLLCad, 0)
        tPoints.SetValue(pURCad, 1)
        Return tPoints

    End Function

#End Region

End Class
End Namespace
