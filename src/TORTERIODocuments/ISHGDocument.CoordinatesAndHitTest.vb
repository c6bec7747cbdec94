' Holds shared save switches and per-document print settings, and converts points and distances
' between world (CAD) coordinates and screen pixels. The conversions rest on shared viewport
' state: the lower-left corners pLLCad and pLLScreen, the world extent pCADWidth/pCADHeight and
' the pixel extent pScreenWidth/pScreenHeight. TransformPoint maps world to screen and
' TransformPointCAD maps screen to world, and the rotation variants turn the result about a pivot
' by -Rotation. GetGraphElementsByPoint hit-tests GraphObjects in layer draw order and can select
' or deselect the hits inside a select transaction. MouseMove uses these pieces on every mouse
' move to pick the object under the cursor, update the object of the active drawing command,
' gather snap points and track grip points.
Imports System.Drawing
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIOControls
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.BeldeTo.text
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.Forms
Imports TORTERIO.BeldeTo.TORTERIOAnnotation
Imports TORTERIO.BeldeTo.Printing

Namespace TORTERIODocuments
Partial Public Class ISHGDocument
    Inherits Object
    Implements ISerializable, IDeserializationCallback, IObjectSyncInfo

#Region "Properties"

    ''' <summary>
    ''' Shared properties, so one value is held for every ISHGDocument instance rather than one per
    ''' document.
    ''' </summary>
    Public Shared Property DontSaveGObj As Boolean
        Get
            Return pDontSaveGObjs
        End Get
        Set(value As Boolean)
            pDontSaveGObjs = value
        End Set
    End Property
    Public Shared Property DontSaveGeomDefsObjs As Boolean
        Get
            Return pDontSaveGeomDefsObjs
        End Get
        Set(value As Boolean)
            pDontSaveGeomDefsObjs = value
        End Set
    End Property
    Public Shared Property Layer2Save As String
        Get
            Return pLayer2Save
        End Get
        Set(value As String)
            pLayer2Save = value
        End Set
    End Property
    Public Shared Property DontSaveInnerLayermanager As Boolean
        Get
            Return pDontSaveInnerLayermanager
        End Get
        Set(value As Boolean)
            pDontSaveInnerLayermanager = value
        End Set
    End Property

#Region "Printing"

    '''<summary>
    ''' Muss True gesetzt werden um den Text zu Drucken
    ''' </summary>
    Public Property DrawText As Boolean
        Get
            Return _DrawText
        End Get
        Set(value As Boolean)
            _DrawText = value
        End Set
    End Property
    ''' <summary>
    ''' Browsable(False) keeps the last-used printer values out of a property grid.
    ''' </summary>
    <Browsable(False)>
    Public Property LastPrintername As String
        Get
            Return pLastPrinterName
        End Get
        Set(value As String)
            pLastPrinterName = value
        End Set
    End Property
    <Browsable(False)>
    Public Property LastPaperformat As System.Drawing.Printing.PageSettings
        Get
            Return pLastPaperFormat
        End Get
        Set(value As System.Drawing.Printing.PageSettings)
            pLastPaperFormat = value
        End Set
    End Property
    <Browsable(False)>
    Public Property LastLandscape As Boolean
        Get
            Return pLastLandscape
        End Get
        Set(value As Boolean)
            pLastLandscape = value
        End Set
    End Property

    Public Property PrintVerfasser As String
        Get
            Return pPrintVerfasser
        End Get
        Set(value As String)
            pPrintVerfasser = value
        End Set
    End Property

    Public Property PrintMasstab As String
        Get
            Return pPrintMasstab
        End Get
        Set(value As String)
            pPrintMasstab = value
        End Set
    End Property

    Public Property PrintInhalt As String
        Get
            Return pPrintInhalt
        End Get
        Set(value As String)
            pPrintInhalt = value
        End Set
    End Property
    Public Property PrintPLKPos As String
        Get
            Return pPrintPLKPos
        End Get
        Set(value As String)
            pPrintPLKPos = value
        End Set
    End Property
    Public Property PrintLogoLU As String
        Get
            Return pPrintLogoLU
        End Get
        Set(value As String)
            pPrintLogoLU = value
        End Set
    End Property
    Public Property PrintLogoLO As String
        Get
            Return pPrintLogoLO
        End Get
        Set(value As String)
            pPrintLogoLO = value
        End Set
    End Property
    Public Property PrintLogoRO As String
        Get
            Return pPrintLogoRO
        End Get
        Set(value As String)
            pPrintLogoRO = value
        End Set
    End Property

    Public Property PrintDescription As String
        Get
            Return pPrintDescription
        End Get
        Set(value As String)
            pPrintDescription = value
        End Set
    End Property

    '''<summary>
    ''' Plkt in Weißem Hintergrund Drucken
    ''' </summary>
    Public Property PrintPlkWhiteBackground As Boolean
        Get
            Return pPrintPlkWhiteBackGrnd
        End Get
        Set(value As Boolean)
            pPrintPlkWhiteBackGrnd = value
        End Set
    End Property

    Public Property PrintLogoRU As String
        Get
            Return pPrintLogoRU
        End Get
        Set(value As String)
            pPrintLogoRU = value
        End Set
    End Property

    Public Property PrintBorderColor As System.Drawing.Color
        Get
            Return pPrintBorderColor
        End Get
        Set(value As System.Drawing.Color)
            pPrintBorderColor = value
        End Set
    End Property

    Public Property PrintFont As System.Drawing.Font
        Get
            Return pPrintFont
        End Get
        Set(value As System.Drawing.Font)
            pPrintFont = value
        End Set
    End Property
    Public Property PrintFontColor As System.Drawing.Color
        Get
            Return pPrintFontColor
        End Get
        Set(value As System.Drawing.Color)
            pPrintFontColor = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the control; SetGraphicsFromBoundControl does nothing until this has been called
    ''' with a non-Nothing control.
    ''' </summary>
    Public Sub SetBoundControl(BoundControl As Control)
        pBoundControl = BoundControl
    End Sub

    Public Sub SetGraphicsFromBoundControl()
        If pBoundControl IsNot Nothing Then
            ' Any exception from CreateGraphics is swallowed, and pGraphics then keeps its
            ' previous value.
            Try
                pGraphics = pBoundControl.CreateGraphics
            Catch ex As Exception

            End Try
        End If
    End Sub

#End Region
    ''' <summary>
    '''  Der aktuelle Befehlstext wird zurückgegeben
    ''' </summary>
    Public ReadOnly Property ActiveText As String
        Get
            Return pCMDActiveText
        End Get
    End Property


    Public Function GeomGroupDefinitionsContains(Key As String) As Boolean
        Return GeomGroupDefinitions.ContainsKey(Key)
    End Function


    ''' <summary>
    ''' Wandelt einen Punkt der in woldkoordinaten ist in bildkoordinaten um.
    ''' </summary>
    ''' <param name="Point">Punkt der transformiert werden soll</param>
    ''' <returns>Transformierter Punkt</returns>
    ''' <remarks></remarks>
    Public Function TransformPoint(ByVal Point As TORTERIOPoint) As PointF
        Dim ImPunkt As PointF
        Dim Verschub As PointF
        ImPunkt = New PointF()
        ' The offset starts as the screen origin, and the block below may overwrite it.
        Verschub = New PointF(pLLScreen.X, pLLScreen.Y)

        If Not IsPrinting Then
            ' On screen with correction enabled, the offset is replaced by a fixed 1 px and 1.8
            ' px, and pLLScreen is ignored. The signs follow the rotation quadrant: Rotation = 2.0
            ' rad lies between π/2 and π, giving (-1, -1.8). Rotation <= 0 or above 3π/2 keeps
            ' (+1, +1.8).
            If Not m_DisableCorrection Then
                Verschub.Y = 1.8
                Verschub.X = 1

                Dim r As Double = System.Math.PI / 2

                If Rotation > 0 AndAlso Rotation <= r Then
                    Verschub.X = Verschub.X * -1
                ElseIf Rotation > r AndAlso Rotation <= System.Math.PI Then
                    Verschub.X = Verschub.X * -1
                    Verschub.Y = Verschub.Y * -1
                ElseIf Rotation > System.Math.PI AndAlso Rotation <= System.Math.PI + r Then
                    Verschub.Y = Verschub.Y * -1
                ElseIf Rotation > System.Math.PI + r Then

                End If
            End If
        End If

        ' The reciprocals are cached. They are recomputed only while pCADWidthRez is 0, so later
        ' changes to pCADWidth or pCADHeight are not picked up until it is reset to 0.
        If pCADWidthRez = 0 AndAlso pCADWidth <> 0 AndAlso pCADHeight <> 0 Then
            pCADHeightRez = 1 / pCADHeight
            pCADWidthRez = 1 / pCADWidth
        End If

        If Point IsNot Nothing AndAlso pLLCad IsNot Nothing Then
            ' Both axes are scaled linearly and Y is flipped because screen Y grows downward.
            ' Example: screen 800x600, world 400x300, pLLCad (100,0), point (300,75): X =
            ' 800*200/400 = 400, Y = 600 - 600*75/300 = 450, each plus the offset.
            ImPunkt.X = pScreenWidth * (Point.X - pLLCad.X) * pCADWidthRez + Verschub.X
            ImPunkt.Y = pScreenHeight - pScreenHeight * (Point.Y - pLLCad.Y) * pCADHeightRez + Verschub.Y

            ' A NaN result, such as one from NaN input coordinates, is replaced by 0 so drawing
            ' code gets a finite value.
            If Single.IsNaN(ImPunkt.X) Then
                ImPunkt.X = 0
            End If
            If Single.IsNaN(ImPunkt.Y) Then
                ImPunkt.Y = 0
            End If

            Return ImPunkt
        Else
            ' A Nothing point or an unset pLLCad yields (0,0) rather than Nothing.
            Return New PointF()
        End If
    End Function

    ''' <summary>
    ''' Wandelt Einzelne Punkte einer wolszeichnung in bildkoordinaten um
    ''' </summary>
    ''' <param name="Points">Array of TORTERIOPoint</param>
    ''' <returns>Array of PointF</returns>
    ''' <remarks></remarks>
    Public Function TransformPoints(ByVal Points() As TORTERIOPoint) As PointF()
        ' The result has the same length as the input, and entries for Nothing points stay (0,0).
        ' A Nothing array throws on GetUpperBound.
        Dim Pfpts() As PointF = New PointF(Points.GetUpperBound(0)) {}
        Dim i As Integer = 0
        Do While i <= Points.GetUpperBound(0)
            If Points(i) IsNot Nothing Then Pfpts(i) = TransformPoint(Points(i))
            i += 1
        Loop
        Return Pfpts
    End Function


    Public Function TransformPoints(ByVal Points As ArrayList) As PointF()
        ' Returns Nothing, not an empty array, for a null or empty list. Every element must be a
        ' TORTERIOPoint or the loop fails on the cast.
        Dim Pfpts() As PointF = Nothing
        If Not Points Is Nothing Then
            If Points.Count > 0 Then
                Dim Geompoint As TORTERIOPoint

                ReDim Pfpts(Points.Count - 1)
                Dim i As Integer = 0
                For Each Geompoint In Points
                    Pfpts(i) = TransformPoint(Geompoint)
                    i += 1
                Next
            End If
        End If
        Return Pfpts
    End Function

    ''' <summary>
    ''' 'Wandelt einen Punkt der in Weltkoordinaten ist in Bildkoordinaten um, und berechnet zusätzlich ein Rotation des bilds
    ''' </summary>
    ''' <param name="Point">Punkt</param>
    ''' <returns>Transformierter punkt</returns>
    Public Function TransformPointWithRotation(ByVal Point As TORTERIOPoint) As PointF
        Dim P1 As PointF
        ' The point is first mapped without rotation and then turned in screen space about
        ' RotationNullPoint. Without a pivot, the unrotated point is returned.
        P1 = TransformPoint(Point)
        If RotationNullPoint IsNot Nothing Then
            Return RotatePoint(RotationNullPoint, TORTERIOPoint.FromPointF(P1), -Rotation).ToPointF
        Else
            Return P1
        End If


    End Function
    ''' <summary>
    ''' 'Wandelt Punkte der in Weltkoordinaten sind in Bildkoordinaten um, und berechnet zusätzlich ein Rotation des bilds
    ''' </summary>
    ''' <param name="Points">aufzählung von punkten</param>
    ''' <returns>Transformierte Punkte</returns>
    Public Function TransformPointsWithRotation(Points As IEnumerable(Of TORTERIOPoint)) As PointF()
        ' Each point goes through TransformPointWithRotation, and input order is kept. A Nothing
        ' sequence throws in For Each.
        Dim pList As New List(Of PointF)

        For Each p In Points
            pList.Add(TransformPointWithRotation(p))
        Next
        Return pList.ToArray
    End Function

    ''' <summary>
    ''' Berechnet die Distanz in Bildkoordinaten die in Weltkoordinaten der Abstand zwischen zwei Punkten beträgt.
    ''' </summary>
    ''' <param name="Dist">Abstand in Wolkoordinaten</param>
    ''' <returns>Distanz in Bildkoordinaten</returns>
    ''' <remarks></remarks>
    Public Function TransformDist2d(ByVal Dist As Double) As Double
        ' An angle of 0 measures the distance along X only, so the result is Dist * pScreenWidth /
        ' pCADWidth.
        Return TransformDist2d(Dist, 0.0)
    End Function

    ''' <summary>
    ''' Berechnet die Distanz in Bildkoordinaten die in Weltkoordinaten der Abstand zwischen zwei Punkten in einem Winkel Beträgt.
    ''' </summary>
    ''' <param name="Dist">Distanz in Weltkoordinaten</param>
    ''' <param name="Angle">Winkel</param>
    Public Function TransformDist2d(ByVal Dist As Double, ByVal Angle As Double) As Double
        ' The distance is split into X and Y parts because the two axes can have different
        ' pixel-per-unit scales. Example: Dist 10, angle 0, 800 px over 400 units gives 20.
        Dim distY As Double = Dist * System.Math.Sin(Angle)
        Dim distX As Double = Dist * System.Math.Cos(Angle)
        ' The factors are computed before the guard. Double division by a zero extent gives
        ' Infinity rather than an exception, and the guard below then returns 0.
        Dim factorX As Double = pScreenWidth / pCADWidth
        Dim factorY As Double = pScreenHeight / pCADHeight
        Try
            If pCADWidth > 0 AndAlso pCADHeight > 0 Then
                Return System.Math.Sqrt((distX * factorX * (distX * factorX)) + (distY * factorY * (distY * factorY)))
            End If
        Catch ex As Exception

        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Berechnet den Abstand zweier Bildpunkte in Weltkoordinaten
    ''' </summary>
    ''' <param name="Src">Startpunkt in Bildkoordinaten</param>
    ''' <param name="dest">Zielpunkt in Bildkoordinaten</param>
    Public Function TransformDist2d(ByVal Src As PointF, ByVal dest As PointF) As TORTERIOPoint
        Dim dx, dy As Integer
        Dim factorX As Double = pCADWidth / pScreenWidth
        Dim factorY As Double = pCADHeight / pScreenHeight
        Dim dist As New TORTERIOPoint()
        ' The pixel deltas are rounded to whole pixels by CInt before scaling, so sub-pixel
        ' differences are lost. Y is not flipped, so a positive screen dy gives a positive world
        ' Y. Example: delta (10.6, 4) with factor 0.5 gives (5.5, 2).
        dx = CInt(dest.X - Src.X)
        dy = CInt(dest.Y - Src.Y)
        dist.X = dx * factorX
        dist.Y = dy * factorY
        Return dist
    End Function

#Region "Transform Coordinates"

    ''' <summary>
    ''' Wandelt einen Punkt von Bildkoordinaten  in Weltkoordinaten
    ''' </summary>
    ''' <param name="SPoint">Bildpunkt</param>
    Public Function TransformPointCAD(ByRef SPoint As PointF) As TORTERIOPoint
        ' The PointF is copied into a new TORTERIOPoint, and the ByRef argument is left unchanged.
        Return TransformPointCAD(TORTERIOPoint.FromPointF(SPoint))
    End Function
    Public Function TransformPointCAD(ByRef SPoint As TORTERIOPoint) As TORTERIOPoint
        Dim CADPoint As New TORTERIOPoint()
        ' Returns Nothing unless both world corners are set, so callers must check for Nothing.
        If pLLCad IsNot Nothing AndAlso pURCad IsNot Nothing Then
            ' This is the inverse of TransformPoint without its pixel correction. Example: with
            ' pLLScreen (0,0), screen (400,450) maps back to X = 100 + 400*400/800 = 300 and Y = 0
            ' + 300 - 300*450/600 = 75.
            CADPoint.X = pLLCad.X + pCADWidth * (SPoint.X - pLLScreen.X) / pScreenWidth
            CADPoint.Y = pLLCad.Y + pCADHeight - pCADHeight * (SPoint.Y - pLLScreen.Y) / pScreenHeight
            Return CADPoint
        Else
            Return Nothing
        End If

    End Function

    Public Function TransformPointsCAD(ByRef Points() As PointF) As TORTERIOPoint()
        ' An empty array gives an empty result, and a Nothing array throws. Entries may be Nothing
        ' when the viewport is unset.
        Dim pts(Points.Length - 1) As TORTERIOPoint
        For i = 0 To Points.Length - 1
            pts(i) = TransformPointCAD(Points(i))
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Wandelt einen Punkt in Rotierten Bildkoordinaten in Wolkoordinaten um
    ''' </summary>
    ''' <param name="sPoint">Punkt in Bildkoordinaten</param>
    ''' <returns>wolkoordinate</returns>
    Public Function TransformPointCAD_WithRotation(sPoint As PointF) As TORTERIOPoint
        Return TransformPointCAD_WithRotation(TORTERIOPoint.FromPointF(sPoint))
    End Function
    ''' <summary>
    ''' Wandelt einen Punkt in Rotierten Bildkoordinaten in Wolkoordinaten um
    ''' </summary>
    ''' <param name="sPoint">Punkt in Bildkoordinaten</param>
    ''' <returns>wolkoordinate</returns>
    Public Function TransformPointCAD_WithRotation(sPoint As TORTERIOPoint) As TORTERIOPoint
        ' When a clip rectangle exists, its first two corners are used, so index 1 must also be
        ' filled.
        If ClipRect IsNot Nothing AndAlso ClipRect(0) IsNot Nothing Then
            Dim clr(1) As TORTERIOPoint
            clr(0) = New TORTERIOPoint(ClipRect(0).X, ClipRect(0).Y)
            clr(1) = New TORTERIOPoint(ClipRect(1).X, ClipRect(1).Y)

            Dim mp As TORTERIOPoint
            mp = New TORTERIOPoint
            ' The centre of the clip rectangle, in screen coordinates. Example: corners (0,0) and
            ' (800,600) give (400,300).
            mp.X = clr(0).X + ((clr(1).X - clr(0).X) / 2)
            mp.Y = clr(1).Y + ((clr(0).Y - clr(1).Y) / 2)

            Dim drehpt As TORTERIOPoint
            ' The pivot and the point are both converted to world coordinates before the world
            ' point is turned by -Rotation about the pivot. This undoes a view rotation about the
            ' screen centre.
            drehpt = TransformPointCAD(mp)
            Dim sp As TORTERIOPoint
            sp = TransformPointCAD(sPoint)
            Return TORTERIO.BeldeTo.Math.Math.RotateVector(drehpt, sp, -Rotation)
        Else
            ' Without a clip rectangle, no rotation is applied.
            Return TransformPointCAD(sPoint)
        End If
    End Function


    Public Function TransformPointCAD_WithRotation(ByRef points() As PointF) As TORTERIOPoint()
        Dim pts(points.Length - 1) As TORTERIOPoint
        For i = 0 To points.Length - 1
            pts(i) = TransformPointCAD_WithRotation(points(i))
        Next
        Return pts
    End Function

#End Region

#Region "Rotation"
    ''' <summary>
    ''' Dreht einen Punkt um einen Fixpunkt um einen gegebenen Winkel im Wzeigersinn.
    ''' </summary>
    ''' <param name="Fixpoint">Fixpunkt</param>
    ''' <param name="VarPoint">zu Dechender Punkt</param>
    ''' <param name="angle">Winkel in Bogenmaß</param>
    ''' <returns>Punkt in Rotierten Bildkoordinaten</returns>
    Public Function RotatePoint(ByVal FixPoint As TORTERIOPoint, ByVal VarPoint As TORTERIOPoint, ByVal angle As Double) As TORTERIOPoint
        Try
            ' The point is moved so the pivot is at the origin, turned with the standard 2D
            ' rotation matrix, and moved back. Example: pivot (0,0), point (1,0), angle π/2 gives
            ' about (0,1).
            Dim Mpt As New TORTERIOPoint(VarPoint.X - FixPoint.X, VarPoint.Y - FixPoint.Y)
            Dim dx As Double = Mpt.X
            Dim dy As Double = Mpt.Y
            Mpt.X = dx * System.Math.Cos(angle) - dy * System.Math.Sin(angle)
            Mpt.Y = dx * System.Math.Sin(angle) + dy * System.Math.Cos(angle)
            With Mpt
                .X += FixPoint.X
                .Y += FixPoint.Y
            End With
            Return Mpt
        Catch exc As Exception
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Gibt Objekte im Punkt aus
    ''' </summary>
    ''' <param name="Point">Punkt</param>
    ''' <returns></returns>
    Public Function GetGraphElementsByPoint(Point As PointF, Optional g As Graphics = Nothing, Optional DontSelect As Boolean = False, Optional Deselect As Boolean = True, Optional checkLayerDrawOrder As Boolean = True, Optional gewerkId As Integer = -1) As ArrayList
        If g IsNot Nothing Then
            ' A passed Graphics replaces pGraphics for later calls too, not just for this one.
            pGraphics = g
        End If
        If Not GraphObjects Is Nothing Then
            Dim ghas As New TORTERIOHashArrayList
            Dim lastDrawOrder As Integer = -1
            ' The coordinates are used as passed, without any transform, so the caller decides
            ' which space PointInObject is tested in.
            Dim p As New TORTERIOPoint(Point.X, Point.Y)
            ' Hits pass the layer filter when gewerkId is -1, when the layer's Attribut1 is 0, or
            ' when Attribut1 equals gewerkId. The hits are sorted by ascending DrawOrder, and the
            ' cast fails if an element is not an ISHGBase.
            Dim orderDraws = (From base As ISHGBase In GraphObjects.Cast(Of Object)() Where base.PointInObject(p) AndAlso (gewerkId = -1 OrElse base.Layer.Attribut1 = 0 OrElse base.Layer.Attribut1 = gewerkId) Order By base.Layer.DrawOrder Select base).ToArray
            If orderDraws IsNot Nothing AndAlso orderDraws.Length > 0 Then
                lastDrawOrder = orderDraws(0).Layer.DrawOrder

                ' Selection changes are wrapped in a transaction only when selection is enabled,
                ' and every Begin is matched by the End below.
                If Not DontSelect Then BeginSelectTransaction()
                For Each GraphObj As ISHGBase In orderDraws
                    ' With checkLayerDrawOrder set, the loop stops at the first hit whose
                    ' DrawOrder differs from the lowest one. Example: hits with orders 2, 2, 5
                    ' return only the two with order 2.
                    If lastDrawOrder <> GraphObj.Layer.DrawOrder And checkLayerDrawOrder Then Exit For
                    If Not DontSelect Then
                        ' Deselect (the default) clears the hits; otherwise they are selected.
                        If Deselect Then
                            GraphObj.DeselectMe()
                        Else
                            GraphObj.SelectMe(False)
                        End If

                    End If

                    ' Only hits with a non-Nothing AttachedObjects are returned, and the
                    ' ContainsKey check on ghas is made only for names already in
                    ' pSelectedObjects.
                    If GraphObj.AttachedObjects IsNot Nothing Then
                        If Not pSelectedObjects.ContainsKey(GraphObj.Name) Then
                            ghas.Add(GraphObj, GraphObj.Name)
                        Else
                            If Not ghas.ContainsKey(GraphObj.Name) Then ghas.Add(GraphObj, GraphObj.Name)
                        End If
                    End If
                Next
                If Not DontSelect Then EndSelectTransaction()
            End If
            Return ghas
        Else
            ' When there are no objects, everything is deselected and Nothing is returned rather
            ' than an empty list.
            DeselectObjects()
            Return Nothing
        End If
    End Function
    ''' <summary>
    '''  Sucht Objekte eines Bestimmten Grafiktyps
    ''' </summary>
    ''' <param name="ElementType">Grafiktyp</param>
    ''' <returns></returns>
    Public Function GetGraphElementsByType(ElementType As Type, Optional DontSelect As Boolean = False) As TORTERIOHashArrayList
        If pGraphObjects IsNot Nothing Then
            Dim lst As New TORTERIOHashArrayList
            For Each gobj As ISHGBase In pGraphObjects
                ' The test is an exact type comparison, so subclasses of ElementType do not match.
                If gobj.GetType Is ElementType Then
                    lst.Add(gobj, gobj.Name)
                    If Not DontSelect Then
                        ' Matching objects are returned even on frozen layers, but they are
                        ' selected only when the layer is unfrozen and the object is not already
                        ' selected.
                        If Not gobj.Layer.Frozen AndAlso pSelectedObjects(gobj.Name) Is Nothing Then
                            gobj.SelectMe(False)
                        End If

                    End If
                Else
                    ' Unless DontSelect is set, every non-matching object is deselected, so the
                    ' selection ends up holding only this type.
                    If Not DontSelect Then gobj.DeselectMe()
                End If
            Next
            Return lst
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Event wenn die Maus bewegt wurde Pos = Bewegte Pos
    ''' </summary>

    Public Function MouseMove(Point As PointF, e As System.Windows.Forms.MouseEventArgs, g As Graphics) As ISHGBase
        Dim foundobject As ISHGBase = Nothing
        ' Subscribers are notified on every move, before any other handling.
        NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(e, EngineMouseEventArgs.MouseAction.Move))
        ' The exact-type test means polyline subclasses are excluded, and the current point
        ' follows the cursor here even when no command is active.
        If pCMDActiveText <> DrawCommands.GripPointMove AndAlso pCMDActiveObject IsNot Nothing AndAlso (pCMDActiveObject.GetType Is GetType(ISHGPolyLine)) Then
            CType(pCMDActiveObject, ISHGPolyLine).SetCurrentPoint(TransformPointCAD(Point))
        End If
        If Not pCMDActive Then
            ' The tooltip timer is created once and stopped on every move. It is restarted below
            ' only when an object is found under the cursor.
            If pToolTipTimer Is Nothing Then
                pToolTipTimer = New System.Windows.Forms.Timer()
            End If
            pToolTipTimer.Interval = m_QuickInfoDelay
            pToolTipTimer.Enabled = False

            ' The hit test runs without selecting and keeps only the lowest draw order, for all
            ' gewerk values.
            Dim gobj As ArrayList = GetGraphElementsByPoint(Point, g, True, True, True, -1)
            pFoundObject = Nothing
            If Not gobj Is Nothing AndAlso gobj.Count > 0 Then
                Dim ls As New SortedList
                For j = 0 To gobj.Count - 1
                    Dim obj As ISHGBase = gobj(j)
                    If obj.Layer IsNot Nothing Then
                        If obj.Layer.Frozen = False Then
                            ' The key is the zero-padded draw order plus the hit index, so the
                            ' sorted order is draw order then hit order. Example: order 3, index 2
                            ' gives "0003_00002". Layerless and frozen hits are skipped.
                            ls.Add(Format(obj.Layer.DrawOrder, "0000") & "_" & Format(j, "00000"), obj)
                        End If
                    End If
                Next
                ' Only the first sorted value is taken, so the result is the earliest unfrozen hit
                ' on the lowest draw order.
                For Each obj As ISHGBase In ls.Values
                    pFoundObject = obj
                    foundobject = obj
                    Exit For
                Next

                If Not pCMDActive Then
                    pToolTipTimer.Enabled = True
                    Dim Mpos As System.Drawing.Point
                    GetCursorPos(Mpos)

                    ' The cursor position at the time of the move travels with the timer in its
                    ' Tag.
                    pToolTipTimer.Tag = Mpos

                End If
            End If

        End If


        pDropToolTipTimerEvent = False

        ' tp is the cursor in world coordinates, and all of the handling below uses it.
        Dim tp As TORTERIOPoint = TransformPointCAD(Point)
        If pOpenedView IsNot Nothing Then
            ' The opened view is hit-tested with the raw screen point but receives the world
            ' point.
            If pOpenedView.PointInObject(TORTERIOPoint.FromPointF(Point)) Then
                pOpenedView.MouseMove(tp, e)
            End If
        End If
        ' Snap points are rebuilt from scratch on every move and gathered only while a command is
        ' active.
        pSnapPoints.Clear()
        If pCMDActive Then
            'Snap Punkte sammeln...
            For Each gr As ISHGBase In pGraphObjects
                If gr IsNot Nothing Then
                    If TypeOf (gr) Is ISnapPointPopulate Then
                        If pCMDActiveObject Is Nothing Then
                            CType(gr, ISnapPointPopulate).PopulateSnapPoint(tp)
                        Else
                            ' The active object does not snap to itself (compared by Name). When
                            ' the active object is not an ISHGBase, such as the list used by copy
                            ' and move, nothing contributes snap points.
                            If TypeOf (pCMDActiveObject) Is ISHGBase AndAlso CType(pCMDActiveObject, ISHGBase).Name <> gr.Name Then
                                CType(gr, ISnapPointPopulate).PopulateSnapPoint(tp)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        If pCMDActive AndAlso pCMDActiveText <> DrawCommands.GripPointMove Then
            If Not pCMDActiveObject Is Nothing AndAlso Object.ReferenceEquals(pCMDActiveObject.GetType, GetType(ISHGPolyLine)) Then
                CType(pCMDActiveObject, ISHGPolyLine).SetCurrentPoint(tp)

            ElseIf pCMDActiveObject IsNot Nothing AndAlso TypeOf (pCMDActiveObject) Is ISHGCircle Then

                Dim cr As ISHGCircle = pCMDActiveObject
                ' The radius becomes the distance from the circle to the cursor, and an empty
                ' rectangle is passed with the redraw request.
                cr.Radius = TORTERIO.BeldeTo.Math.Math.GetDist2d(cr, tp)

                NotifySubscribers(New RectangleF(), New RequestRedrawEventArgs("Circle Set Radius"))

            ElseIf Not pCMDActiveObject Is Nothing Then
                If pCMDActiveText = DrawCommands.Copy OrElse pCMDActiveText = DrawCommands.Move Then
                    If pCMDTag = "InCopy" OrElse pCMDTag = "InMove" Then
                        For Each tObj As ISHGBase In CType(pCMDActiveObject, ArrayList)
                            ' Each object is moved by the cursor's offset from pCMDTempObj, which
                            ' is only read here and never updated.
                            Dim lp As TORTERIOPoint = pCMDTempObj
                            tObj.MoveDelta(New TORTERIOPoint(tp.X - lp.X, tp.Y - lp.Y))

                        Next
                    End If
                End If
            End If
        End If
        If pCMDActive AndAlso pCMDActiveText = DrawCommands.Rotate Then
            If pCMDActiveObject IsNot Nothing AndAlso TypeOf (pCMDActiveObject) Is ISHGBase Then
                If CType(pCMDActiveObject, ISHGBase).MeasureObjects IsNot Nothing AndAlso CType(pCMDActiveObject, ISHGBase).MeasureObjects.ContainsKey("AnglePoly") Then
                    Dim plyrot As ISHGPolyLine = CType(pCMDActiveObject, ISHGBase).MeasureObjects("AnglePoly")
                    If plyrot IsNot Nothing Then
                        ' The angle is measured in degrees from the first point of AnglePoly to
                        ' the cursor, plus the view Rotation.
                        Dim actangle As Double = TORTERIO.BeldeTo.Math.Math.RadToDegree(TORTERIO.BeldeTo.Math.Math.AngleFromXAxis(plyrot.Points(0), tp) + Rotation)
                        Dim RotStep As Integer = 0
                        ' The checks run in ascending order, so the largest snap step that is set
                        ' wins. Example: with AngleSnap5 and AngleSnap15 both set, the step is 15.
                        If (Me.SnapMode And SnapModeEnum.AngleSnap1) = SnapModeEnum.AngleSnap1 Then RotStep = 1
                        If (Me.SnapMode And SnapModeEnum.AngleSnap5) = SnapModeEnum.AngleSnap5 Then RotStep = 5
                        If (Me.SnapMode And SnapModeEnum.AngleSnap10) = SnapModeEnum.AngleSnap10 Then RotStep = 10
                        If (Me.SnapMode And SnapModeEnum.AngleSnap15) = SnapModeEnum.AngleSnap15 Then RotStep = 15
                        If RotStep > 0 Then
                            ' CInt rounds to the nearest multiple of the step. Example: 37.4 with
                            ' step 5 gives 7.48, then 7, then 35. The cursor is then turned back
                            ' by 2.4 degrees about the first point so the polyline lies on 35
                            ' degrees.
                            Dim newActAngle As Integer = CInt(actangle / RotStep) * RotStep

                            Dim rtpt As TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.RotateVector(plyrot.Points(0), tp, -TORTERIO.BeldeTo.Math.Math.DegreeToRad(actangle - newActAngle))
                            plyrot.SetCurrentPoint(rtpt)
                            actangle = newActAngle
                        Else
                            plyrot.SetCurrentPoint(tp)
                        End If
                        If pRotateForm IsNot Nothing Then
                            ' VB Mod keeps the sign, so a negative angle such as -30 is shown as
                            ' -30.
                            pRotateForm.numRot.Value = actangle Mod 360
                        End If

                    End If

                End If
            End If


        End If
        ' With no grip selected, the first grip near the cursor becomes the found grip. With a
        ' grip selected, that grip follows the cursor instead.
        If SelectedGripPoint Is Nothing Then
            pFoundGripPoint = Nothing
            If pGripPoints IsNot Nothing AndAlso pGripPoints.Count > 0 Then

                For Each gp As ISHGGripPoint In pGripPoints
                    If gp.IsMouseNear(tp) Then
                        pFoundGripPoint = gp
                        Exit For
                    End If
                Next
            End If
        Else
            SelectedGripPoint.Move(tp)
        End If


        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left

            Case Windows.Forms.MouseButtons.Middle

            Case Windows.Forms.MouseButtons.Right

        End Select

        ' The result is Nothing while a command is active, because the hit test runs only when no
        ' command is active.
        Return foundobject
    End Function

#End Region


End Class
End Namespace
