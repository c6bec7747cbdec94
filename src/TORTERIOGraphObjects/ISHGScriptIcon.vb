' Places a script icon at a point and passes most of its behaviour, including drawing, bounds, hit
' tests, selection, grip moves and snap points, to a handler that ISHGScriptIconManager returns
' for the current ScriptName. The handler is looked up again on every access, so changing
' ScriptName switches handlers from the next call on. The object itself keeps position, scale and
' rotation, and runs the two-stage move and rotate. MoveDelta and RotateDelta hold pending values,
' and MoveEnd and RotateEnd commit or drop them before informing the handler.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.Structures
Imports TORTERIO.TypeConverters

Namespace TORTERIOGraphObjects
    ''' <summary>
    '''     Script Icon ist eine Sonderform zum Hervorheben/Generieren von Clickpunkten usw..
    '''     kein Vergleich zum FBD !!!
    ''' </summary>
    <Serializable()> _
    Public Class ISHGScriptIcon
        Inherits ISHGBase

        Implements ISerializable
        Implements IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate

        Private pScaleX As Double = 1
        Private pScaleY As Double = 1
        ''' <summary>
        ''' True from the first RotateDelta until RotateEnd.
        ''' </summary>
        <NonSerialized()> _
        Private pInRotate As Boolean = False
        ''' <summary>
        ''' Pending angle of a running rotate; the Rotation getter adds it, and RotateEnd either
        ''' commits it or drops it.
        ''' </summary>
        <NonSerialized()> _
        Private pRotateDelta As Double = 0
        <NonSerialized()> _
        Private Shared m_TypeFieldInfo As Dictionary(Of String, System.Reflection.FieldInfo)

        Public Property ScriptName() As String
            Get
                Return _ScriptName
            End Get
            Set(ByVal value As String)
                _ScriptName = value
            End Set
        End Property

        <Browsable(False)> _
        Public ReadOnly Property ScreenPoint() As TORTERIOPoint
            Get
                Return pScreenPoint
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property ScriptHandler() As ISHGScriptIconHandlerBase
            Get
                Return ISHGScriptIconManager.GetHandler(_ScriptName)
            End Get
        End Property


        <Browsable(False)> _
        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.ScriptIcon
            End Get
        End Property


#Region "======== Properties ========"
        <DisplayName("Skalierung X"), Category("Geometrie")> _
        Public Property ScaleX() As Double
            Get
                Return pScaleX
            End Get
            Set(ByVal Value As Double)
                ' Every change of scale or rotation clears the base Matrix to Nothing, as
                ' RotateEnd does.
                pScaleX = Value
                MyBase.Matrix = Nothing
            End Set
        End Property
        <DisplayName("Skalierung Y"), Category("Geometrie")> _
        Public Property ScaleY() As Double
            Get
                Return pScaleY
            End Get
            Set(ByVal Value As Double)
                pScaleY = Value
                MyBase.Matrix = Nothing
            End Set
        End Property
        <DisplayName("Rotation"), Category("Geometrie")> _
        Public Overrides Property Rotation() As Double
            Get
                ' Includes the pending delta, so during a rotate a base of 30 with a delta of 15
                ' reads as 45; Copy uses this value too.
                Return MyBase.Rotation + pRotateDelta
            End Get
            Set(ByVal Value As Double)
                MyBase.Rotation = Value
                MyBase.Matrix = Nothing
            End Set
        End Property
        Public ReadOnly Property InRotate() As Boolean
            Get
                Return pInRotate
            End Get
        End Property
        Private _ScriptName As String
        Private _AppSpaceUID As Guid
        Public Property AppSpaceUID() As Guid
            Get
                Return _AppSpaceUID
            End Get
            Set(ByVal value As Guid)
                _AppSpaceUID = value
            End Set
        End Property
#End Region

        Public Sub New()
            MyBase.New("", "SCRIPTICON")

        End Sub
        ''' <summary>
        ''' Sets only the script name; the position keeps its defaults.
        ''' </summary>
        Public Sub New(ByVal sriptName As String)
            MyBase.New("", "SCRIPTICON")
            Me.ScriptName = sriptName
        End Sub
        ''' <summary>
        ''' Sets the position but no script name, so until one is assigned, ScriptHandler is looked
        ''' up with Nothing.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint)
            MyBase.New(Name, "SCRIPTICON")
            MyBase.X = Point.X
            MyBase.Y = Point.Y
            MyBase.Z = Point.Z
        End Sub
        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal scriptName As String)
            MyBase.New(Name, "SCRIPTICON")
            MyBase.X = Point.X
            MyBase.Y = Point.Y
            MyBase.Z = Point.Z
            Me.ScriptName = scriptName
        End Sub

        Public Overrides Sub Draw(ByVal g As Graphics)
            ScriptHandler.Draw(g, Me)
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Return ScriptHandler.GetBounds(Me)
        End Function

        Public Function ExtendsScreen() As PointF()
            Return ScriptHandler.ExtendsScreen(Me)
        End Function

        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Return ScriptHandler.PointInObject(Point, Me)
        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
            Return ScriptHandler.PointOnObject(Point, Me)
        End Function

        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return ScriptHandler.AreaIntersects(area, Me)
        End Function

        Public Overrides Sub DeselectMe()
            ScriptHandler.DeselectMe(Me)
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            ScriptHandler.SelectMe(Me, MultiSelect)
        End Sub

        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub

        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            ' The icon moves by the held delta, which a grip move does not set. The selected grip
            ' is then passed to the handler as both arguments. Without one the handler is not
            ' called.
            If pMoveDelta IsNot Nothing Then
                ' For example, a held delta of (3, -2) moves an icon at (10, 10) to (13, 8).
                X += pMoveDelta.X
                Y += pMoveDelta.Y
            End If
            pMoveDelta = Nothing
            Dim _grip As ISHGGripPoint = Document.SelectedGripPoint
            If _grip IsNot Nothing Then
                ScriptHandler.MoveGripPointEnd(_grip, _grip, Me)
            End If

        End Sub

        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
            If Not pInRotate Then
                pInRotate = True
            End If
            ' Each call replaces the previous delta instead of adding to it, so every call carries
            ' the total angle since the rotate began; calls with 10 and then 25 leave 25 pending.
            pRotateDelta = radDegree
            ScriptHandler.RotateDelta(Me, radDegree)
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
            If Not abort Then
                ' On commit the pending delta is added to pRot, so 30 plus 25 gives 55; on abort
                ' it is dropped. In both cases the delta, matrix and rotate flag are reset before
                ' the handler is told.
                pRot += pRotateDelta

            End If
            pRotateDelta = 0
            Matrix = Nothing
            pInRotate = False
            ScriptHandler.RotateEnd(Me, abort)

        End Sub

        Public Overloads Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) _
    Implements IGripPointMove.MoveGripPoint
            ScriptHandler.MoveGripPoint(GripPoint, Point, Me)
        End Sub

        Public Overrides Function Copy() As Object
            ' The copy gets a CopyName name, the current position and the script name, and the
            ' rotation it reads includes any pending delta.
            Dim result = Document.AddScriptIcon(CopyName(Name, 0), New TORTERIOPoint(X, Y), ScriptName)
            result.Rotation = Rotation
            CopyBase(result)
            Return result
        End Function

        Public Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            ScriptHandler.PopulateSnapPoint(Point, Me)

        End Sub
        ''' <summary>
        ''' Sets only the flag; it neither adds grips nor notifies the document.
        ''' </summary>
        Public Sub SetSelection(ByVal selected As Boolean)
            pSelected = selected
        End Sub

        ''' <summary>
        ''' Passes the given icon, which need not be this one, to the document's selection.
        ''' </summary>
        Public Sub Add2SelectedObject(ByVal icon As ISHGScriptIcon, Optional ByVal notify As Boolean = True, Optional ByVal multiSelect As Boolean = False)
            Document.Add2SelectedObject(icon, notify, multiSelect)
        End Sub
        Public Sub RemoveSelectedObject(ByVal icon As ISHGScriptIcon, Optional ByVal notify As Boolean = True)
            Document.RemoveSelectedObject(icon, notify)
        End Sub
        Private pShowGripPoints As Boolean?
        Public Overrides ReadOnly Property ShowGripPoints
            Get
                ' Nothing means no override, so the base value applies;
                ' SetGripPointVisible(Nothing) restores that.
                If Not pShowGripPoints.HasValue Then
                    Return MyBase.ShowGripPoints
                Else
                    Return pShowGripPoints.Value
                End If
            End Get
        End Property

        Public Sub SetGripPointVisible(ByVal visible As Boolean?)
            pShowGripPoints = visible
        End Sub
        ''' <summary>
        ''' Serialization
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Built parameterless, then filled from the stream by SetObjectDataInternal.
            MyBase.New

            Me.SetObjectDataInternal(info, context)
        End Sub
        Public Overridable Sub GetObjectData( _
            ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext) _
            Implements System.Runtime.Serialization.ISerializable.GetObjectData

            Me.GetObjectDataInternal(info, context)

        End Sub

        Public Overridable Sub OnDeserialization( _
            ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization

            ' Runs after the object graph is read and restores LayerName from the deserialised
            ' layer object.
            If MyBase.pLayer IsNot Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub


    End Class

End Namespace
