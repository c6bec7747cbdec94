Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' What a script icon does. The host derives a handler per script name and registers it with
    ''' ISHGScriptIconManager; an icon without one gets this plain behaviour: a square marker on the
    ''' icon's point, turned by its rotation, with one grip that moves the icon.
    ''' </summary>
    Public Class ISHGScriptIconHandlerBase

        ''' <summary>Half the side of the marker, in screen units.</summary>
        Protected Const MarkerSize As Single = 6

        Public Overridable Sub Draw(ByVal g As Graphics, ByVal icon As ISHGScriptIcon)
            g.DrawPolygon(icon.Document.BrushManager.GetPenForElement(icon), ExtendsScreen(icon))
        End Sub

        ''' <summary>The marker's corners on screen, turned by the icon's rotation.</summary>
        Public Overridable Function ExtendsScreen(ByVal icon As ISHGScriptIcon) As PointF()
            Dim tCenter As PointF = icon.Document.TransformPoint(icon)
            Dim tCorners() As PointF = { _
                New PointF(tCenter.X - MarkerSize, tCenter.Y - MarkerSize), New PointF(tCenter.X + MarkerSize, tCenter.Y - MarkerSize), _
                New PointF(tCenter.X + MarkerSize, tCenter.Y + MarkerSize), New PointF(tCenter.X - MarkerSize, tCenter.Y + MarkerSize)}
            ' Screen Y points down, so a counter-clockwise turn is a negative angle here.
            Return Math.Math.RotatePoints(tCenter, tCorners, -Math.Math.DegreeToRad(icon.Rotation))
        End Function

        ''' <summary>The box around the marker in CAD units.</summary>
        Public Overridable Function GetBounds(ByVal icon As ISHGScriptIcon) As RectangleF
            Dim tCorners() As TORTERIOPoint = ExtendsScreen(icon).Select(Function(c) icon.Document.TransformPointCAD(c)).ToArray()
            Return RectangleF.FromLTRB(CSng(tCorners.Min(Function(p) p.X)), CSng(tCorners.Min(Function(p) p.Y)), CSng(tCorners.Max(Function(p) p.X)), CSng(tCorners.Max(Function(p) p.Y)))
        End Function

        ''' <summary>p is a screen point.</summary>
        Public Overridable Function PointInObject(ByVal p As TORTERIOPoint, ByVal icon As ISHGScriptIcon) As Boolean
            Return Math.Math.PointInArea(p, ExtendsScreen(icon).Select(Function(c) TORTERIOPoint.FromPointF(c)).ToArray()) = 1
        End Function

        Public Overridable Function PointOnObject(ByVal p As TORTERIOPoint, ByVal icon As ISHGScriptIcon) As Integer
            Return -1
        End Function

        ''' <summary>True when the icon's point lies in the CAD area.</summary>
        Public Overridable Function AreaIntersects(ByVal area() As TORTERIOPoint, ByVal icon As ISHGScriptIcon) As Boolean
            Return Math.Math.PointInArea(icon, area) = 1
        End Function

        ''' <summary>One grip on the icon's point.</summary>
        Public Overridable Sub SelectMe(ByVal icon As ISHGScriptIcon, ByVal multiSelect As Boolean)
            If icon.Selected Then Exit Sub
            If CBool(icon.ShowGripPoints) Then
                icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.X, icon.Y), icon.Document, 0, icon, icon.IsReadonly), GripKey(icon))
            End If
            icon.Add2SelectedObject(icon, False, multiSelect)
            icon.SetSelection(True)
            icon.Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overridable Sub DeselectMe(ByVal icon As ISHGScriptIcon)
            icon.Document.GripPoints.Remove(GripKey(icon))
            ' The flag goes first, so RemoveSelectedObject does not call DeselectMe again.
            icon.SetSelection(False)
            icon.RemoveSelectedObject(icon, False)
            icon.Document.NotifySelectionChangedSubscribers()
        End Sub

        Private Shared Function GripKey(ByVal icon As ISHGScriptIcon) As String
            Return icon.Name & "_SCRIPTICON_0"
        End Function

        ''' <summary>The icon follows its grip.</summary>
        Public Overridable Sub MoveGripPoint(ByVal gp As ISHGGripPoint, ByVal p As TORTERIOPoint, ByVal icon As ISHGScriptIcon)
            icon.X = p.X
            icon.Y = p.Y
        End Sub

        Public Overridable Sub MoveGripPointEnd(ByVal g1 As ISHGGripPoint, ByVal g2 As ISHGGripPoint, ByVal icon As ISHGScriptIcon)
            icon.SetAEInfo()
        End Sub

        ''' <summary>The icon's Rotation already holds the angle; the turn is shown by redrawing.</summary>
        Public Overridable Sub RotateDelta(ByVal icon As ISHGScriptIcon, ByVal radDegree As Double)
            icon.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("ScriptIcon RotateDelta"))
        End Sub

        Public Overridable Sub RotateEnd(ByVal icon As ISHGScriptIcon, ByVal abort As Boolean)
            If Not abort Then icon.SetAEInfo()
            icon.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("ScriptIcon RotateEnd"))
        End Sub

        ''' <summary>The icon's point, as an insertion point.</summary>
        Public Overridable Sub PopulateSnapPoint(ByVal p As TORTERIOPoint, ByVal icon As ISHGScriptIcon)
            icon.Document.SnapPoints.Add(New ISHGSnapPoint(icon, Math.Math.GetDist2d(icon, p), ISHGDocument.SnapModeEnum.GMN_INS, icon.Document, icon))
        End Sub

    End Class

End Namespace
