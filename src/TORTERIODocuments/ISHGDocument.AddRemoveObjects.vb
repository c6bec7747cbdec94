' Adds drawing objects of each kind to the document, removes them by name or by reference, draws a
' reversible frame on screen and selects the neighbours of a polyline. Most Add methods follow the
' same sequence. They set the shared ISHGBase counter, build or take the object, attach it to this
' document and a layer, and store it keyed by its Name. Objects go into pGraphObjects and group
' definitions into GeomGroupDefinitions. The method then asks subscribers to redraw (the polyline
' methods skip this step) and calls SetAEInfo. Unless a layer name is passed, the layer comes from
' pLayerManager.CurrentLayer, so a current layer must exist first. DrawRevFrame keeps static state
' between calls and is called repeatedly with a moving second point, starting with a call that
' passes Reset.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.TORTERIOSelections
Imports TORTERIO.BeldeTo.ViewPorts
Imports TORTERIO.BeldeTo.TORTERIOTools
Imports TORTERIO.BeldeTo.TORTERIODialogs
Imports TORTERIO.BeldeTo.Global_Variables
Imports TORTERIO.BeldeTo.LANRELIO_Drawing
Imports System.Drawing
Imports System.Windows.Forms
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.Math

Namespace TORTERIODocuments
Partial Public Class ISHGDocument
    Implements System.Runtime.Serialization.ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback
    Implements IObjectSyncInfo

    ''' <summary>
    ''' Only clears the pDrawRevFrame flag. It does not itself erase the frame that DrawRevFrame
    ''' drew last.
    ''' </summary>
    Public Sub EndRevFrameDraw()
        pDrawRevFrame = False
    End Sub

    ''' <summary>
    ''' Draws a frame from pRevFrameBasePoint, given in document coordinates and passed through
    ''' TransformPoint, to SecPoint, which is already in control coordinates. Drawing a reversible
    ''' frame twice in the same place cancels it out, so each call redraws the previous rectangle to
    ''' erase it and then draws the new one.
    ''' </summary>
    Public Sub DrawRevFrame(ByVal SecPoint As PointF, Optional ByVal Reset As Boolean = False)
        ' LastView and FirstCall are Static locals, so they keep their values between calls for
        ' this document instance. LastView is the rectangle currently drawn on screen.
        Static LastView As System.Drawing.Rectangle = Nothing
        Static FirstCall As Boolean
        Dim CurrentView As System.Drawing.Rectangle
        Dim ptfBasePoint As PointF
        Dim ptfSecPoint As PointF

        ' Pass Reset on the first call of a sequence so the erase step is skipped. Without it, the
        ' stored LastView is drawn again, and that may be a rectangle from an earlier sequence.
        If Reset Then FirstCall = True

        ' Both points are rounded to whole pixels and then mapped from pBoundControl client
        ' coordinates to screen coordinates, because DrawReversibleFrame works on the screen.
        ptfBasePoint = CType(pBoundControl.PointToScreen(System.Drawing.Point.Round(TransformPoint(pRevFrameBasePoint))), PointF)
        ptfSecPoint = CType(pBoundControl.PointToScreen(System.Drawing.Point.Round(SecPoint)), PointF)

        ' Width and height are signed differences, so moving left or up gives negative sizes. For
        ' example, a base at screen (200,100) and a second point at (150,180) give X=200, Y=100,
        ' Width=-50 and Height=80.
        CurrentView = New System.Drawing.Rectangle(CInt(ptfBasePoint.X), CInt(ptfBasePoint.Y), CInt(ptfSecPoint.X - ptfBasePoint.X), CInt(ptfSecPoint.Y - ptfBasePoint.Y))


        ' Erases the previous frame by drawing it again, since a second reversible draw restores
        ' the pixels beneath it.
        If Not (FirstCall) Then
            ControlPaint.DrawReversibleFrame(LastView, Color.Black, FrameStyle.Dashed)
        End If

        ControlPaint.DrawReversibleFrame(CurrentView, Color.Black, FrameStyle.Dashed)

        ' Remembers what is now on screen so the next call can erase it.
        LastView = CurrentView
        FirstCall = False
    End Sub


#Region " Zeichnungsobjekte hinzufügen  AddXXX "

    ''' <summary>
    ''' Fügt ein neues Zeichnungsobjekt zur Dokumentenklasse hinzu
    ''' </summary>
    ''' <param name="graphObject">Zeichnungsobjekt</param>
    Public Sub AddGraphObject(ByRef graphObject As ISHGBase)
        ' Delegates to the layer-name overload, using the current layer's name.
        AddGraphObject(graphObject, pLayerManager.CurrentLayer.Name)
    End Sub

    ''' <summary>
    ''' Fügt ein neues Zeichnungsobjekt zur Dokumentenklasse hinzu
    ''' </summary>
    ''' <param name="graphObject">Zeichnungsobjekt</param>
    ''' <param name="layerName">Name des Layers, zu dem das Zeichnungsobjekt hinzugefügt werden soll</param>
    Public Sub AddGraphObject(ByRef graphObject As ISHGBase, layerName As String)
        ' Sets the shared counter to the stored object count plus one, before the Nothing check,
        ' so it changes even when graphObject is Nothing. With 7 stored objects it becomes 8.
        ISHGBase.SetCount(pGraphObjects.Count + 1)
        If (Not (graphObject Is Nothing)) Then
            graphObject.Document = Me
            graphObject.LayerName = layerName

            ' The name is passed through CopyName with 0 before it is used as the key, so the
            ' stored key is whatever CopyName returns rather than the caller's name as given.
            graphObject.Name = graphObject.CopyName(graphObject.Name, 0)

            ' The object is stored under this resulting Name, which is the key that
            ' RemoveGraphObject(Name) looks up later.
            pGraphObjects.Add(graphObject, graphObject.Name)

            ' Subscribers get a redraw request whose argument names the calling operation.
            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGraphObject"))
        End If
        ' SetAEInfo runs on every call, including when graphObject is Nothing and nothing was
        ' added.
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Fügt eine Linie zur Dokumentenklasse hinzu
    ''' </summary>
    Public Function AddLine(Name As String, StartPoint As TORTERIOPoint, EndPoint As TORTERIOPoint) As ISHGLinie
        Dim pLine As ISHGLinie = Nothing
        ' Like AddGraphObject and AddHatch, this uses only pGraphObjects.Count + 1 for the
        ' counter.
        ISHGBase.SetCount(pGraphObjects.Count + 1)
        pLine = New ISHGLinie(Name, StartPoint, EndPoint)
        Dim Result As ISHGLinie = Nothing
        ' A freshly constructed object is never Nothing, so this block always runs. The same guard
        ' recurs in the other Add methods.
        If (Not (pLine Is Nothing)) Then
            pLine.Document = Me
            pLine.LayerName = pLayerManager.CurrentLayer.Name

            Result = pLine

            ' The caller's Name is used as the key unchanged; there is no CopyName step here as
            ' there is in AddGraphObject.
            pGraphObjects.Add(pLine, pLine.Name)
            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddLine"))
        End If
        SetAEInfo()
        Return Result
    End Function

    ''' <summary>
    ''' Fügt eine Schraffur zur Dokumentenklasse hinzu
    ''' </summary>
    Public Function AddHatch(Name As String, Blockname As String) As ISHGHatch
        ISHGBase.SetCount(pGraphObjects.Count + 1)
        ' Blockname is handed to the ISHGHatch constructor as given. The document only sets the
        ' layer and registers the hatch.
        Dim pHatch As ISHGHatch = New ISHGHatch(Name, Blockname)
        Dim Result As ISHGHatch = Nothing
        If (Not (pHatch Is Nothing)) Then
            pHatch.Document = Me
            pHatch.LayerName = pLayerManager.CurrentLayer.Name
            Result = pHatch

            pGraphObjects.Add(pHatch, pHatch.Name)
            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddHatch"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddPolyLine(Name As String, Points As TORTERIOPoint()) As ISHGPolyLine
        ' Delegates with the current layer's name.
        Return AddPolyLine(Name, Points, pLayerManager.CurrentLayer.Name)
    End Function

    Public Function AddPolyLine(Name As String, Points() As TORTERIOPoint, layerName As String) As ISHGPolyLine
        ISHGBase.SetCount(pGraphObjects.Count + 1)
        Dim pPolyLine As ISHGPolyLine = New ISHGPolyLine(Name)
        Dim Result As ISHGPolyLine = Nothing
        If (Not (pPolyLine Is Nothing)) Then
            pPolyLine.Document = Me
            ' A single point (upper bound 0) starts the polyline through BeginDraw, as
            ' BeginPolyLine does. An array of two or more points is assigned as the vertex list,
            ' and so is an empty array (upper bound -1). When Points is Nothing, the polyline is
            ' left without points.
            If ((Not (Points) Is Nothing) AndAlso Points.GetUpperBound(0) = 0) Then
                pPolyLine.BeginDraw(Points(0))
            ElseIf ((Not (Points) Is Nothing)) Then
                pPolyLine.Points = Points
            End If
            ' The layer is taken from the parameter, not from the current layer, and is set after
            ' the points.
            pPolyLine.LayerName = layerName
            ' This method sends no redraw request to subscribers, unlike AddLine.
            pGraphObjects.Add(pPolyLine, pPolyLine.Name)

            Result = pPolyLine
        End If
        SetAEInfo()
        Return Result
    End Function
    Public Function BeginPolyLine(Name As String, Point As TORTERIOPoint) As ISHGPolyLine
        ' Here the counter becomes its own value plus the object count plus one. With Count 10 and
        ' 4 stored objects it becomes 15, whereas AddLine or AddHatch would set it to 5.
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pPolyLine As ISHGPolyLine = New ISHGPolyLine(Name)
        Dim Result As ISHGPolyLine = Nothing
        If (Not (pPolyLine Is Nothing)) Then
            pPolyLine.Document = Me
            pPolyLine.LayerName = pLayerManager.CurrentLayer.Name
            ' The polyline is started at Point through BeginDraw on the current layer, and the
            ' returned object is the same instance stored in pGraphObjects.
            pPolyLine.BeginDraw(Point)
            pGraphObjects.Add(pPolyLine, pPolyLine.Name)

            Result = pPolyLine
            ' SetAEInfo is called only inside the guarded block here, and no redraw request is
            ' sent.
            SetAEInfo()
        End If
        Return Result
    End Function

    Public Function AddIcon(Name As String, Point As TORTERIOPoint, Icon As Icon) As ISHGIcon
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pIcon As ISHGIcon = New ISHGIcon(Name, Point, Icon)
        Dim Result As ISHGIcon = Nothing
        If (Not (pIcon Is Nothing)) Then
            pIcon.Document = Me
            pIcon.LayerName = pLayerManager.CurrentLayer.Name
            ' Icons get the negated document rotation in the same unit as Rotation, with no degree
            ' conversion, unlike text.
            pIcon.Rotation = -Me.Rotation
            Result = pIcon
            pGraphObjects.Add(pIcon, pIcon.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddIcon"))
        End If
        SetAEInfo()
        Return Result
    End Function

    ''' <summary>
    ''' Adds an icon created by a bitmap
    ''' </summary>
    ''' <param name="Name">Name of the new graphic object</param>
    ''' <param name="Point">Location of the icons</param>
    ''' <param name="Image">GDI bitmap to draw</param>
    ''' <returns>New icon graphic object</returns>
    Public Function AddIcon(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Image As System.Drawing.Image) As ISHGIcon
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pIcon As ISHGIcon = New ISHGIcon(Name, Point, Image)
        Dim Result As ISHGIcon = Nothing
        If (Not (pIcon Is Nothing)) Then
            pIcon.Document = Me
            pIcon.LayerName = pLayerManager.CurrentLayer.Name
            pIcon.Rotation = -Rotation
            Result = pIcon
            pGraphObjects.Add(pIcon, pIcon.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddIcon"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddIcon(Name As String, Point As TORTERIOPoint, ImageName As String) As ISHGIcon
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' Only the name goes to the constructor. Position is copied coordinate by coordinate,
        ' including Z, and the image is referenced by ImageName rather than passed as an object.
        Dim pIcon As ISHGIcon = New ISHGIcon(Name)
        pIcon.X = Point.X
        pIcon.Y = Point.Y
        pIcon.Z = Point.Z
        pIcon.ImageName = ImageName

        Dim Result As ISHGIcon = Nothing
        If (Not (pIcon Is Nothing)) Then
            pIcon.Document = Me
            pIcon.LayerName = pLayerManager.CurrentLayer.Name
            pIcon.Rotation = -Rotation
            Result = pIcon
            pGraphObjects.Add(pIcon, pIcon.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddIcon"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddCircle(Name As String, Point As TORTERIOPoint, Radius As Double) As ISHGCircle
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' Centre and radius go to the ISHGCircle constructor unchanged, and no rotation is applied
        ' to circles.
        Dim pCircle As ISHGCircle = New ISHGCircle(Name, Point, Radius)
        Dim Result As ISHGCircle = Nothing
        If (Not (pCircle Is Nothing)) Then
            pCircle.Document = Me
            pCircle.LayerName = pLayerManager.CurrentLayer.Name
            Result = pCircle
            pGraphObjects.Add(pCircle, pCircle.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddCircle"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddText(Name As String, Point As TORTERIOPoint, Text As String) As ISHGText
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pText As ISHGText = New ISHGText(Name, Point, Text)
        Dim Result As ISHGText = Nothing
        If (Not (pText Is Nothing)) Then
            pText.Document = Me
            pText.LayerName = pLayerManager.CurrentLayer.Name
            ' Rotation is negated and converted from radians to degrees, and only when it is
            ' nonzero; otherwise the constructor's default stays. For example, Rotation = π/2
            ' gives -90 degrees.
            If Rotation <> 0 Then
                pText.Rotation = Math.Math.RadToDegree(-Rotation)
            End If
            ' Text is added scaled, with a fixed CAD height of 0.3 unless the overload with a
            ' height is called.
            pText.Scaled = True
            pText.CadHeight = 0.3

            Result = pText
            pGraphObjects.Add(pText, pText.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddText"))

        End If
        SetAEInfo()
        Return Result
    End Function

    ''' <summary>
    ''' Adds a text graphic object with a given text size
    ''' </summary>
    ''' <param name="Name">Name of the graphic object</param>
    ''' <param name="Point">Location of the graphic object</param>
    ''' <param name="Text">Text to draw</param>
    ''' <param name="height">Height of the characters in Page units</param>
    ''' <returns>New text graphic object</returns>
    Public Function AddText(Name As String, Point As TORTERIOPoint, Text As String, height As Double) As ISHGText
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pText As ISHGText = New ISHGText(Name, Point, Text)
        Dim Result As ISHGText = Nothing
        If (Not (pText Is Nothing)) Then
            pText.Document = Me
            pText.LayerName = pLayerManager.CurrentLayer.Name
            If Rotation <> 0 Then
                pText.Rotation = Math.Math.RadToDegree(-Rotation)
            End If
            pText.Scaled = True
            ' The caller's height replaces the fixed 0.3 used by the other overload. Scaled is
            ' still set to True.
            pText.CadHeight = height

            Result = pText
            pGraphObjects.Add(pText, pText.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddText"))

        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddEllipse(Name As String, Center As TORTERIOPoint, TopLeft As TORTERIOPoint, BottomRight As TORTERIOPoint) As ISHGEllipse
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' The ellipse is defined by a centre and two corner points taken as given. The document
        ' adds only the layer and the registration.
        Dim pEllipse As ISHGEllipse = New ISHGEllipse(Name, Center, TopLeft, BottomRight)
        Dim Result As ISHGEllipse = Nothing
        If (Not (pEllipse Is Nothing)) Then
            pEllipse.Document = Me
            pEllipse.LayerName = pLayerManager.CurrentLayer.Name
            Result = pEllipse
            pGraphObjects.Add(pEllipse, pEllipse.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddEllipse"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddArc(Name As String, Center As TORTERIOPoint, StartAngle As Double, SweepAngle As Double, Radius As Double) As ISHGArc
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' Angles and radius go to ISHGArc as given, with no adjustment for the document Rotation,
        ' unlike text.
        Dim pArc As ISHGArc = New ISHGArc(Name, Center, StartAngle, SweepAngle, Radius)
        Dim Result As ISHGArc = Nothing
        If (Not (pArc Is Nothing)) Then
            pArc.Document = Me
            pArc.LayerName = pLayerManager.CurrentLayer.Name
            Result = pArc
            pGraphObjects.Add(pArc, pArc.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddArc"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddEllipticalArc(Name As String, Center As TORTERIOPoint, TopLeft As TORTERIOPoint, BottomRight As TORTERIOPoint, StartAngle As Double, SweepAngle As Double) As ISHGEllipticalArc
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pArc As ISHGEllipticalArc = New ISHGEllipticalArc(Name, Center, TopLeft, BottomRight, StartAngle, SweepAngle)
        Dim Result As ISHGEllipticalArc = Nothing
        If (Not (pArc Is Nothing)) Then
            pArc.Document = Me
            pArc.LayerName = pLayerManager.CurrentLayer.Name
            Result = pArc
            pGraphObjects.Add(pArc, pArc.Name)

            ' The redraw request for elliptical arcs reuses the AddArc label.
            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddArc"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddGroupDefiniton(Name As String) As ISHGGroupDefinition
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' Group definitions are stored in GeomGroupDefinitions, not pGraphObjects. A duplicate
        ' Name returns Nothing without adding, notifying or calling SetAEInfo, but the counter has
        ' already been set by then.
        If Not GeomGroupDefinitions.ContainsKey(Name) Then
            Dim pGroupDefinition As ISHGGroupDefinition = New ISHGGroupDefinition(Name)
            Dim Result As ISHGGroupDefinition = Nothing
            If (Not (pGroupDefinition Is Nothing)) Then
                pGroupDefinition.Document = Me
                pGroupDefinition.LayerName = pLayerManager.CurrentLayer.Name
                Result = pGroupDefinition
                GeomGroupDefinitions.Add(pGroupDefinition, pGroupDefinition.Name)

                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGroupDef"))
            End If
            SetAEInfo()
            Return Result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Takes an existing definition object instead of building one. The duplicate check uses the
    ''' Name argument, while the entry is stored under GroupDefinition.Name, so the check covers the
    ''' stored key only when the two are equal. A Nothing definition returns Nothing but still runs
    ''' SetAEInfo.
    ''' </summary>
    Public Function AddGroupDefiniton(Name As String, GroupDefinition As ISHGGroupDefinition) As ISHGGroupDefinition
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        If Not GeomGroupDefinitions.ContainsKey(Name) Then
            Dim Result As ISHGGroupDefinition = Nothing
            If (Not (GroupDefinition Is Nothing)) Then
                ' The passed definition is attached to this document and put on the current layer,
                ' overwriting whatever document and layer it carried before.
                GroupDefinition.Document = Me
                GroupDefinition.LayerName = pLayerManager.CurrentLayer.Name
                Result = GroupDefinition
                GeomGroupDefinitions.Add(GroupDefinition, GroupDefinition.Name)

                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGroupDef"))
            End If
            SetAEInfo()
            Return Result
        Else
            Return Nothing
        End If
    End Function

    Public Function AddGroupInstance(Name As String, BlockName As String, BasePoint As TORTERIOPoint) As ISHGGroupInstance
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' BlockName is handed to the ISHGGroupInstance constructor unchanged; this method does not
        ' look it up in GeomGroupDefinitions.
        Dim pGroupInstance As ISHGGroupInstance = New ISHGGroupInstance(Name, BlockName, BasePoint)
        Dim Result As ISHGGroupInstance = Nothing
        If (Not (pGroupInstance Is Nothing)) Then
            pGroupInstance.Document = Me
            pGroupInstance.LayerName = pLayerManager.CurrentLayer.Name
            Result = pGroupInstance
            pGraphObjects.Add(pGroupInstance, pGroupInstance.Name)

            'Jede neue Instanz wird gezeichnet
            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGroupIns"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddScriptIcon(Name As String, Point As TORTERIOPoint) As ISHGScriptIcon
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pScriptIcon As ISHGScriptIcon = New ISHGScriptIcon(Name, Point)
        Dim Result As ISHGScriptIcon = Nothing
        If (Not (pScriptIcon Is Nothing)) Then
            pScriptIcon.Document = Me
            pScriptIcon.LayerName = pLayerManager.CurrentLayer.Name
            Result = pScriptIcon
            pGraphObjects.Add(pScriptIcon, pScriptIcon.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddScriptIcon"))
        End If
        SetAEInfo()
        Return Result
    End Function
    Public Function AddScriptIcon(Name As String, Point As TORTERIOPoint, scriptKey As String) As ISHGScriptIcon
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        ' Same as the two-argument overload, except that scriptKey is passed to the constructor.
        Dim pScriptIcon As ISHGScriptIcon = New ISHGScriptIcon(Name, Point, scriptKey)
        Dim Result As ISHGScriptIcon = Nothing
        If (Not (pScriptIcon Is Nothing)) Then
            pScriptIcon.Document = Me
            pScriptIcon.LayerName = pLayerManager.CurrentLayer.Name
            Result = pScriptIcon
            pGraphObjects.Add(pScriptIcon, pScriptIcon.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddScriptIcon"))
        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddSingleText(Name As String, Point As TORTERIOPoint, Text As String) As ISHGSingleText
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pText As ISHGSingleText = New ISHGSingleText(Name, Point, Text)
        Dim Result As ISHGSingleText = Nothing
        If (Not (pText Is Nothing)) Then
            pText.Document = Me
            pText.LayerName = pLayerManager.CurrentLayer.Name
            If Rotation <> 0 Then
                pText.Rotation = Math.Math.RadToDegree(-Rotation)
            End If
            ' CadHeight is 0.3 as in AddText, but Scaled is not set here, so the constructor's
            ' value stays. The redraw label is AddText.
            pText.CadHeight = 0.3
            Result = pText
            pGraphObjects.Add(pText, pText.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddText"))

        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddAttribute(Name As String, Point As TORTERIOPoint, Text As String) As ISHGAttribute
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pText As ISHGAttribute = New ISHGAttribute(Name, Point, Text)
        Dim Result As ISHGAttribute = Nothing
        If (Not (pText Is Nothing)) Then
            pText.Document = Me
            pText.LayerName = pLayerManager.CurrentLayer.Name
            If Rotation <> 0 Then
                pText.Rotation = Math.Math.RadToDegree(-Rotation)
            End If
            ' Follows the same rotation and height rules as AddSingleText; only the object type
            ' and the redraw label differ.
            pText.CadHeight = 0.3
            Result = pText
            pGraphObjects.Add(pText, pText.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddAttribute"))

        End If
        SetAEInfo()
        Return Result
    End Function

    Public Function AddView(Name As String, ScreenView As System.Drawing.Rectangle, CADView As TORTERIORectangle) As TORTERIOView
        ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
        Dim pView As TORTERIOView = New TORTERIOView(ScreenView)
        Dim Result As TORTERIOView = Nothing
        If (Not (pView Is Nothing)) Then
            pView.Document = Me
            ' The view is put on the current layer and stored in pGraphObjects like any drawing
            ' object.
            pView.LayerName = pLayerManager.CurrentLayer.Name
            Result = pView
            ' The view is keyed by the Name that TORTERIOView assigns to itself.
            pGraphObjects.Add(pView, pView.Name)

            NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddView"))
        End If

        SetAEInfo()

        Return Result
    End Function
#End Region

#Region " Objekte entfernen RemoveGraphObject "
    ''' <summary>
    ''' Entfernt ein Grafikobjekt aus der Kollektion der Grafikobjekte
    ''' </summary>
    ''' <param name="Name">Grafikobjektname</param>
    ''' <returns>Bool'scher Wert ob das Grafik enthalten ist</returns>
    Public Function RemoveGraphObject(Name As String) As Boolean
        ' The object is looked up by Name and then removed by its own Name. When the lookup yields
        ' Nothing, the method returns False and changes nothing.
        Dim pGraphObject As ISHGBase = CType(pGraphObjects(Name), ISHGBase)
        RemoveGraphObject = False
        If Not pGraphObject Is Nothing Then
            pGraphObjects.Remove(pGraphObject.Name)
            ' Clearing the local variable has no effect outside this method. No redraw request is
            ' sent after a removal.
            pGraphObject = Nothing
            RemoveGraphObject = True
            SetAEInfo()
        End If
    End Function

    ''' <summary>
    ''' Entfernt ein Grafikobjekt aus der Kollektion der Grafikobjekte
    ''' </summary>
    ''' <param name="GObj">Instanz eines Grafikobjektes</param>
    ''' <returns>true wenn Grafikobjekt enthalten ist</returns>
    Public Function RemoveGraphObject(ByRef GObj As ISHGBase) As Boolean
        ' True is returned for any non-Nothing argument. Removal is by GObj.Name, and the method
        ' does not first check that the object was stored.
        RemoveGraphObject = False

        If Not GObj Is Nothing Then
            pGraphObjects.Remove(GObj.Name)
            ' GObj is ByRef, so the caller's variable is set to Nothing as well.
            GObj = Nothing
            RemoveGraphObject = True
            SetAEInfo()
        End If
    End Function

#End Region

    ''' <summary>
    ''' Selects each element that GetNeighborElements returns for the polyline, passing
    ''' Double.MaxValue as the distance when none is given.
    ''' </summary>
    Public Sub SelectNeighborElements(element As ISHGPolyLine, Optional maxDist As Double = Double.MaxValue)
        Dim list As List(Of ISHGBase) = GetNeighborElements(element, maxDist)
        ' If list is Nothing, list?.Count is Nothing and the comparison is not True, so nothing is
        ' selected. An empty list also skips the transaction.
        If list?.Count > 0 Then
            ' EndSelectTransaction is reached only after SelectMe has been called on every element
            ' of the list.
            BeginSelectTransaction()
            For Each el In list
                el.SelectMe(True)
            Next
            EndSelectTransaction()
        End If
    End Sub

End Class
End Namespace
