' Holds the command state machine of the drawing document, a polyline neighbour search, set-up of
' the document's transient lists, a one-shot tooltip timer, and the creation and last-change
' stamps. ExcecuteCmd keeps its state between calls in the pCMD fields: the active command text,
' its object, arguments and tag, the last real command, and a flag that holds a command open.
' Every start, commit or abort is announced through NotifyCommandCommitAbortEventSuibscribers.
' Copy and Move need two Commit calls: the first only arms them. Each Commit restamps the change
' info through SetAEInfo unless stamping is suspended.
Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIODocuments

  Partial Public Class ISHGDocument
    Implements ISerializable, IDeserializationCallback, IObjectSyncInfo

    ''' <summary>
    ''' Returns the polylines of the same GewerkID that count as neighbours of baseElement. The
    ''' candidates are serializable graph objects of that GewerkID, cast to polylines. With a finite
    ''' maxDist they are first cut down by a bounding-box test. A candidate is then kept if some
    ''' pair of points, one on each polyline, is within maxDist and the segment between them crosses
    ''' no other candidate. With the default maxDist every point pair passes the distance check, so
    ''' only the crossing test decides. A Nothing baseElement gives an empty list.
    ''' </summary>
    Public Function GetNeighborElements(baseElement As TORTERIOGraphObjects.ISHGPolyLine, _
                                        Optional maxDist As Double = Double.MaxValue) _
                                        As List(Of TORTERIOGraphObjects.ISHGBase)
      Dim ContainerRectangle As TORTERIOGraphObjects.ISHGPolyLine = baseElement
      Dim retVal As New List(Of TORTERIOGraphObjects.ISHGBase)
      If ContainerRectangle IsNot Nothing Then
        Dim containerGewerkID = ContainerRectangle.GewerkID
        Dim allInGewerk = GraphObjects.Cast(Of Object)().Select(Function(tBase) CType(tBase, TORTERIOGraphObjects.ISHGBase)).Where(Function(tBase) tBase.CanSerialize AndAlso tBase.GewerkID = containerGewerkID).Select(Function(tBase) CType(tBase, TORTERIOGraphObjects.ISHGPolyLine)).ToList
        ' ToList never yields Nothing, so in practice this only skips an empty candidate list.
        If allInGewerk?.Count > 0 Then
          If maxDist <> Double.MaxValue Then
            Dim toremovePoly As New List(Of TORTERIOGraphObjects.ISHGPolyLine)
            ' Extends is read as two corner points. From corners A and B this builds a closed ring
            ' A, (B.X, A.Y), B, (A.X, B.Y), A. For example, (0,0) and (4,2) become (0,0), (4,0),
            ' (4,2), (0,2), (0,0). Extends must hold at least two points.
            Dim containerRectangleBounds = ContainerRectangle.Extends.ToList
            containerRectangleBounds.Insert(1, New TORTERIOPoint(containerRectangleBounds(1).X, containerRectangleBounds(0).Y))
            containerRectangleBounds.Add(New TORTERIOPoint(containerRectangleBounds(0).X, containerRectangleBounds(2).Y))
            containerRectangleBounds.Add(New TORTERIOPoint(containerRectangleBounds(0).X, containerRectangleBounds(0).Y))
            For Each tPoly In allInGewerk
              Dim bIsInDist As Boolean = False
              Dim polyBounds = tPoly.Extends.ToList
              polyBounds.Insert(1, New TORTERIOPoint(polyBounds(1).X, polyBounds(0).Y))
              polyBounds.Add(New TORTERIOPoint(polyBounds(0).X, polyBounds(2).Y))
              polyBounds.Add(New TORTERIOPoint(polyBounds(0).X, polyBounds(0).Y))
              ' Only box corners are compared here, not edges. Two long boxes lying side by side
              ' can still fail this test if their corners are far apart. They are then left to the
              ' overlap test below.
              For Each tP In polyBounds
                For Each tP1 In containerRectangleBounds

                  If Math.Math.GetDist2d(tP1, tP) <= maxDist Then
                    bIsInDist = True
                    Exit For
                  End If
                Next
                If bIsInDist Then Exit For
              Next
              ' Boxes that overlap or contain one another stay candidates even when no pair of
              ' corners is close.
              If Not bIsInDist Then _
                bIsInDist = Math.Math.AreaOverLapArea(containerRectangleBounds.ToArray, polyBounds.ToArray)
              If Not bIsInDist Then toremovePoly.Add(tPoly)
            Next
            ' The removals are collected first and applied after the loop, because removing from
            ' allInGewerk inside its own For Each would break the enumeration.
            For Each tPolyRemove In toremovePoly
              allInGewerk.Remove(tPolyRemove) 'remove polyeslines 
            Next
          End If

          ' The sight-line test uses the actual polyline points, not the boxes. The first visible
          ' close pair is enough, and both loops stop there.
          For Each tPolyIn In allInGewerk
            Dim bIsInDist As Boolean = False
            For Each tP In ContainerRectangle.Points
              For Each tP1 In tPolyIn.Points
                If maxDist = Double.MaxValue OrElse Math.Math.GetDist2d(tP, tP1) <= maxDist Then
                  Dim bIsOverlappedByAnotherWall As Boolean = False
                  For Each tPolyAll In allInGewerk
                    ' A result that is not Nothing means the segment meets that polyline. Such a
                    ' pair is hidden, and the search moves on to the next pair.
                    If tPolyAll IsNot tPolyIn AndAlso Math.Math.IntersectionWithArea(New TORTERIOPoint() {tP, tP1}, _
                                                                      tPolyAll.Points) IsNot Nothing Then
                      bIsOverlappedByAnotherWall = True
                      Exit For
                    End If
                  Next
                  If Not bIsOverlappedByAnotherWall Then
                    bIsInDist = True
                    Exit For
                  End If
                End If
              Next
              If bIsInDist Then Exit For
            Next
            If bIsInDist Then
              retVal.Add(tPolyIn)
            End If
          Next

        End If

      End If
      Return retVal
    End Function

    ''' <summary>
    ''' Searches in GraphObjects with Command cmd and runs it
    ''' </summary>
    ''' <param name="Cmd">the command to run</param>
    ''' <returns>error codes</returns>
    Public Function ExcecuteCmd(ByVal Cmd As String) As Integer
      ' Same as the two-argument overload with no arguments, so pCMDLastArgs and pCMDActiveArgs
      ' become Nothing.
      ExcecuteCmd = ExcecuteCmd(Cmd, Nothing)
    End Function

    ''' <summary>
    ''' Searches in GraphObjects with Command cmd and runs it
    ''' </summary>
    ''' <param name="Cmd">the command to run</param>
    ''' <returns>error codes</returns>
    Public Function ExcecuteCmd(ByVal Cmd As String, ByVal Args() As Object) As Integer

      ' An empty command is used instead of Nothing, so the comparisons and ToLower below cannot
      ' fail on it.
      If Cmd Is Nothing Then Cmd = ""
      ' Starting a new command while another is active commits the old one implicitly. An
      ' unfinished PolyLine is then taken out of pGraphObjects and disposed, so no half-drawn line
      ' stays behind.
      If pCMDActive AndAlso Cmd <> DrawCommands.Abort And Cmd <> DrawCommands.Commit Then
        Dim ev1 As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, _
                                                   pCMDActiveArgs, True)
        NotifyCommandCommitAbortEventSuibscribers(ev1) 'Commit Last Command

        If pCMDActiveObject IsNot Nothing Then
          If pCMDActiveText = DrawCommands.PolyLine Then
            pGraphObjects.Remove(DirectCast(pCMDActiveObject, TORTERIOGraphObjects.ISHGBase).Name)
            pCMDActiveObject.dispose()
            pCMDActiveObject = Nothing
          End If
        End If
        pCMDActiveText = ""

      End If
      ' The flag is set on every call. Abort and Commit clear it again in their branches.
      pCMDActive = True
      ' pCMDLast keeps the last real command. The abort branch checks it for Rotate, and the
      ' commit branch checks it for GripPointMove.
      If Cmd <> DrawCommands.Commit And Cmd <> DrawCommands.Abort Then
        pCMDLast = Cmd
        pCMDLastArgs = Args
      End If


      ' Both sides are lower-cased, so this dispatch ignores case. The earlier comparisons against
      ' Abort and Commit do not lower-case.
      Select Case Cmd.ToLower
        Case DrawCommands.Abort.ToLower()

          pCMDActive = False
          Dim ev2 As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, _
                                                     pCMDActiveArgs, True)
          NotifyCommandCommitAbortEventSuibscribers(ev2)
          ' Aborting a grip point move puts the grip back at its MoveBasePoint.
          If pCMDActiveText IsNot Nothing AndAlso pCMDActiveText.ToLower = DrawCommands.GripPointMove.ToLower AndAlso SelectedGripPoint IsNot Nothing Then
            SelectedGripPoint.Move(SelectedGripPoint.MoveBasePoint)
            SelectedGripPoint = Nothing
          End If

          ' A partly drawn object is cleaned up and removed on abort. Grip point moves, copies,
          ' moves and rotations keep their object.
          If pCMDActiveText IsNot Nothing AndAlso pCMDActiveText <> DrawCommands.Copy AndAlso _
            pCMDActiveText <> DrawCommands.Move AndAlso _
            pCMDActiveObject IsNot Nothing AndAlso pCMDLast <> DrawCommands.Rotate Then
            If TypeOf pCMDActiveObject Is TORTERIOGraphObjects.ISHGBase Then
              If pCMDActiveText <> DrawCommands.GripPointMove Then
                CType(pCMDActiveObject, TORTERIOGraphObjects.ISHGBase).CleanAbort()
                pGraphObjects.Remove(CType(pCMDActiveObject, TORTERIOGraphObjects.ISHGBase).Name)
              End If
            End If

            pCMDActiveObject = Nothing
          End If
          ' For Move, pCMDActiveObject must be an ArrayList of ISHGBase objects. A zero delta
          ' followed by MoveEnd ends each object's move with no offset.
          If pCMDActiveText IsNot Nothing AndAlso pCMDActiveText = DrawCommands.Move AndAlso pCMDActiveObject IsNot Nothing Then
            For Each tGr As TORTERIOGraphObjects.ISHGBase In CType(pCMDActiveObject, ArrayList)
              tGr.MoveDelta(New TORTERIOPoint(0, 0))
              tGr.MoveEnd()
            Next
            pCMDActiveObject = Nothing
          End If

          ' pCMDTag tells how far a copy got. With "BeginCopy" nothing has been added yet. With
          ' "InCopy" the copies already in the document are removed by name.
          If pCMDActiveText = DrawCommands.Copy Then
            Select Case pCMDTag
              Case "BeginCopy"
                pCMDActiveObject = Nothing
              Case "InCopy"
                For Each tGr As TORTERIOGraphObjects.ISHGBase In pCMDActiveObject
                  RemoveGraphObject(tGr.Name)
                Next
                pCMDActiveObject = Nothing
            End Select
            pCMDTag = Nothing
          End If
          pCMDActiveText = ""

        Case DrawCommands.Commit.ToLower
          ' Every commit stamps the document's last-change info, unless stamping is suspended.
          SetAEInfo()

          pCMDActive = False
          If pCMDLast <> DrawCommands.GripPointMove Then

            ' GetType Is matches only the exact ISHGPolyLine type, so EndDraw is never called on a
            ' derived type.
            If pCMDActiveObject IsNot Nothing AndAlso pCMDActiveObject.GetType Is GetType(TORTERIOGraphObjects.ISHGPolyLine) Then
              DirectCast(pCMDActiveObject, TORTERIOGraphObjects.ISHGPolyLine).EndDraw()
            End If
          End If
          ' The names and objects of selected objects that are not read-only are collected before
          ' the selection is cleared. Read-only objects stay in the document. Subscribers get the
          ' BeforeDelete event with the list while the objects still exist.
          If pCMDActiveText.ToLower() = DrawCommands.Delete.ToLower AndAlso pSelectedObjects.Count > 0 Then
            Dim slDeleted As New StringCollection
            Dim alDeleted As New ArrayList
            For Each tobj As TORTERIOGraphObjects.ISHGBase In pSelectedObjects
              If Not tobj.IsReadonly Then
                slDeleted.Add(tobj.Name)
                alDeleted.Add(tobj)
              End If
            Next
            DeselectObjects()
            GripPoints.Clear()
            Dim ev As New CommandCommitAbortEventArgs(DrawCommands.BeforeDelete, _
                                                      Cmd, alDeleted, pCMDActiveArgs, False)
            NotifyCommandCommitAbortEventSuibscribers(ev)
            Dim sen As StringEnumerator = slDeleted.GetEnumerator
            While sen.MoveNext
              ' The object is fetched before RemoveGraphObject so that it can still be disposed
              ' afterwards.
              Dim tobj As TORTERIOGraphObjects.ISHGBase = pGraphObjects(sen.Current)
              RemoveGraphObject(sen.Current)
              If tobj IsNot Nothing Then tobj.Dispose()
              tobj = Nothing
            End While
            DeselectObjects()
            GripPoints.Clear()
          End If

          If pCMDActiveText.ToLower() = DrawCommands.Copy.ToLower OrElse _
             pCMDActiveText.ToLower = DrawCommands.Move.ToLower Then

            ' Two-step Copy and Move. Take Copy with no active object: the first Commit finds an
            ' empty tag, sets pCMDDontCommit and the tag "BeginCopy", and raises no event. The
            ' command stays active with its text unchanged. A second Commit then finds the tag set
            ' and commits normally.
            If pCMDActiveObject Is Nothing Then
              If pCMDTag Is Nothing OrElse pCMDTag.Length = 0 Then
                pCMDDontCommit = True
                pCMDTag = CType(IIf(pCMDActiveText.ToLower() = DrawCommands.Copy.ToLower, "BeginCopy", "BeginMove"), String)
              Else
                pCMDDontCommit = False
              End If
            End If
          End If

          ' Committing raises the event and clears the active command state. The trailing block
          ' below then sets pCMDActiveText to the Commit command itself.
          If Not pCMDDontCommit Then
            'Commit Last Command if not Dontcommit
            Dim ev As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, _
                                                      pCMDActiveArgs, False)

            NotifyCommandCommitAbortEventSuibscribers(ev)
            pCMDActiveText = ""
            pCMDActiveArgs = Nothing
            pCMDActiveObject = Nothing
            pCMDTag = Nothing
            pCMDTempObj = Nothing
          End If


        Case DrawCommands.Rotate.ToLower
          ' Rotate acts only on a single selected group instance or script icon. Otherwise the
          ' call does nothing beyond the state updates around the Select.
          If SelectedObjects.Count = 1 AndAlso (TypeOf SelectedObjects(0) Is TORTERIOGraphObjects.ISHGGroupInstance _
                                                OrElse (TypeOf (SelectedObjects(0)) Is TORTERIOGraphObjects.ISHGScriptIcon)) Then
            CType(SelectedObjects(0), TORTERIOGraphObjects.ISHGBase).RotateEnd(True)
            pRotateForm = New FRotateGraphObject
            pRotateForm.Document = Me
            pRotateForm.BoundControl = pBoundControl
            ' The start angle is the object's rotation plus the document rotation in degrees. For
            ' example, 350 plus 30 gives 380, and Mod 360 gives 20. VB's Mod keeps the sign of the
            ' dividend, so a negative sum stays negative.
            pRotateForm.StartAngle = (CType(SelectedObjects(0), TORTERIOGraphObjects.ISHGBase).Rotation + _
                              Math.Math.RadToDegree(Rotation)) Mod 360
            pRotateForm.numRot.Value = (CType(SelectedObjects(0), TORTERIOGraphObjects.ISHGBase).Rotation + _
                              Math.Math.RadToDegree(Rotation)) Mod 360

            pRotateForm.StartPosition = FormStartPosition.CenterParent
            pRotateForm.TopMost = True
            AddHandler pRotateForm.FormClosed, AddressOf RotationFormClosed
            Dim GpSnap As TORTERIOGraphObjects.ISHGGripPoint = Nothing
            If Args IsNot Nothing AndAlso Args.Length > 0 AndAlso TypeOf Args(0) Is TORTERIOGraphObjects.ISHGGripPoint Then
              GpSnap = CType(Args(0), TORTERIOGraphObjects.ISHGGripPoint)
            End If
            ' If the snapped grip point carries an attribute, the rotation targets that attribute
            ' instead of the selected object.
            If GpSnap?.Tag IsNot Nothing AndAlso TypeOf (GpSnap.Tag) Is TORTERIOGraphObjects.ISHGAttribute Then
              pCMDActiveObject = GpSnap.Tag
            Else
              pCMDActiveObject = SelectedObjects(0)

            End If

            pCMDActiveText = Cmd

            If TypeOf pCMDActiveObject Is TORTERIOGraphObjects.ISHGBase Then
              Dim tBase As TORTERIOGraphObjects.ISHGBase = CType(pCMDActiveObject, TORTERIOGraphObjects.ISHGBase)
              ' An angle-measuring polyline starts at the snap grip. It is registered in the
              ' object's MeasureObjects, which are created on first use.
              Dim tPly As TORTERIOGraphObjects.ISHGPolyLine = BeginPolyLine("AnglePoly", GpSnap)
              tPly.M_Show = True
              tPly.M_Angle = True
              tPly.M_PointLengths = True
              If tBase.MeasureObjects Is Nothing Then
                tBase.MeasureObjects = New TORTERIOHashArrayList
              End If

              tBase.MeasureObjects.Add(tPly, tPly.Name)
            End If
            ' The dialog is modeless. RotationFormClosed runs when it is closed.
            pRotateForm.Show(pRotateForm.BoundControl)
          End If

        Case Else
          ' Any other command is only announced to the subscribers, with its new arguments.
          Dim ev As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, _
                                                      Args, False)
          NotifyCommandCommitAbortEventSuibscribers(ev)
      End Select

      ' A held-open Copy or Move keeps its text, arguments and tag and stays active. In every
      ' other case the command just run becomes the active text, and the tag is cleared.
      If Not pCMDDontCommit Then
        pCMDActiveText = Cmd
        pCMDActiveArgs = Args
        pCMDTag = Nothing
      Else
        pCMDActive = True
      End If
      pCMDDontCommit = False
    End Function

    Public Sub NewLayerManager()
      pLayerManager = New TORTERIOLayers.TORTERIOLayerManager
    End Sub

    ''' <summary>
    ''' Called by the constructor and after deserialization. It replaces each list with a new empty
    ''' instance, so any earlier selection, grips, snap points and external draw functions are
    ''' dropped.
    ''' </summary>
    Public Sub InitAfterDeserialize()
      pGripPoints = New TORTERIOHashArrayList()
      pSelectedObjects = New TORTERIOHashArrayList()
      ' So do the other lists that are not saved, and the draw order comparer.
      pSnapPoints = New List(Of TORTERIOGraphObjects.ISHGSnapPoint)
      pDrawableObjects = New TORTERIOHashArrayList()
      pExternalDrawFunctions = New Dictionary(Of String, ExternalDrawObjects)
      pDrawOrderSorter2 = New DrawOrderGBaseComparer()
    End Sub

    ''' <summary>
    ''' The graph object list and layer manager are created before the transient lists.
    ''' SetCreateInfo then stamps both the creation and the change info. For a new document,
    ''' SetCount receives 1, because the list is still empty.
    ''' </summary>
    Sub New()
      pGraphObjects = New TORTERIOHashArrayList()
      pGeomGroupDefinitions = New TORTERIOHashArrayList()
      NewLayerManager()
      InitAfterDeserialize()
      SetCreateInfo()
      TORTERIOGraphObjects.ISHGBase.SetCount(pGraphObjects.Count + 1)
      DrawText = PropertyService.Get(Of Boolean)("RKVView.Core.DrawText", False)
    End Sub

    ''' <summary>
    ''' Requests a tooltip for pFoundObject only if the cursor stayed within 5 pixels on each axis
    ''' of the Point stored in the timer's Tag, and only if none was already sent. The timer is
    ''' stopped, disposed and cleared on every tick, so each timer fires at most once.
    ''' </summary>
    Private Sub ToolTipTimerEplapsed(sender As Object, e As EventArgs) Handles pToolTipTimer.Tick

      Dim tPoint As New Point
      If GetCursorPos(tPoint) Then
        Dim OldPoint As Point
        OldPoint = CType(pToolTipTimer.Tag, Point)
        If System.Math.Abs(OldPoint.X - tPoint.X) < 5 AndAlso
        System.Math.Abs(OldPoint.Y - tPoint.Y) < 5 AndAlso
        Not pDropToolTipTimerEvent Then

          NotifyToolTipRequestEventSubscribers(pFoundObject)
          pDropToolTipTimerEvent = True
        End If
      End If
      pToolTipTimer.Enabled = False
      pToolTipTimer.Dispose()
      pToolTipTimer = Nothing

    End Sub

    Public Sub ShutDown()
      ' Only sets the flag. Nothing is released here.
      pShuttingDown = True


    End Sub

#Region " Serialization "

    Public Property AEComment() As String
      Get
        Return _AEComment
      End Get
      Set(value As String)
        _AEComment = value
      End Set
    End Property

    Public Property AEComputer() As String
      Get
        Return _AEComputer

      End Get
      Set(ByVal Value As String)
        _AEComputer = Value
      End Set
    End Property

    ''' <summary>
    ''' The date stamps are strings in yyyyMMddHHmmss form. These fixed-width, year-first digits
    ''' sort as strings in time order.
    ''' </summary>
    Public Property AEDateTime() As String
      Get
        Return _AEDateTime
      End Get
      Set(value As String)
        _AEDateTime = value
      End Set
    End Property
    Public Property AEUser() As String
      Get
        Return _AEUser
      End Get
      Set(value As String)
        _AEUser = value
      End Set
    End Property

    Public Property CreateComputer() As String
      Get
        Return _CreateComputer
      End Get
      Set(value As String)
        _CreateComputer = value
      End Set
    End Property

    Public Property CreateDateTime() As String
      Get
        Return _CreateDateTime
      End Get
      Set(value As String)
        _CreateDateTime = value
      End Set
    End Property

    Public Property CreateUser() As String
      Get
        Return _CreateUser
      End Get
      Set(value As String)
        _CreateUser = value
      End Set
    End Property

    ''' <summary>
    ''' Uses local time. While suspended, the user, machine and time of the last change are left as
    ''' they are.
    ''' </summary>
    Public Sub SetAEInfo()
      If Not _AESuspended Then
        _AEDateTime = Format(Now, "yyyyMMddHHmmss")
        _AEUser = Utilites.Info.UserName
        _AEComputer = Utilites.Info.MachineName
      End If
    End Sub

    ''' <summary>
    ''' The creation fields are written even while change stamping is suspended. The change fields
    ''' are then updated through SetAEInfo.
    ''' </summary>
    Public Sub SetCreateInfo()

      _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
      _CreateUser = Utilites.Info.UserName
      _CreateComputer = Utilites.Info.MachineName
      SetAEInfo()
    End Sub
#Region " Interfaces "
    ''' <summary>
    ''' The comment is stored even while change stamping is suspended.
    ''' </summary>
    Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
      _AEComment = Comment
    End Sub

    ''' <summary>
    ''' Resuming does not restamp. The change info is next updated on the following SetAEInfo call,
    ''' such as a Commit.
    ''' </summary>
    Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE

      _AESuspended = False
    End Sub

    ''' <summary>
    ''' Suspension blocks only SetAEInfo. SetCreateInfo and SetAEComment still write their fields.
    ''' </summary>
    Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
      _AESuspended = True
    End Sub


#End Region

#End Region

  End Class
End Namespace
