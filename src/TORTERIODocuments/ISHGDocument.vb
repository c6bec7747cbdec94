Option Strict Off
Option Explicit On

Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics
Imports System.Drawing.Drawing2D
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.BeldeTo.TORTERIOIfc

Namespace TORTERIODocuments
<Serializable()> _
Partial Public Class ISHGDocument
    Implements System.Runtime.Serialization.ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback
    Implements IObjectSyncInfo

#Region "Initialization"

    'GDI RopCodes (dwROP1) for BitlbtNew
    Public Const BLTROP As Int32 = &HCC0020
    ''' <summary>
    ''' Shared, so changing it affects every document in the process at once.
    ''' </summary>
    Public Shared pKlickDist As Int16 = 15
    ''' <summary>
    ''' These flags are Shared. They apply to all documents together and are never part of a saved
    ''' document.
    ''' </summary>
    <NonSerialized()> Private Shared pDontSaveGObjs As Boolean = False
    <NonSerialized()> Private Shared pDontSaveGeomDefsObjs As Boolean = False
    <NonSerialized()> Private Shared pDontSaveInnerLayermanager As Boolean = False
    <NonSerialized()> Private Shared pLayer2Save As String = ""

#End Region

#Region "Properties - Fields"

    'The Graphics context of the current document
    <NonSerialized()> Private pGraphics As System.Drawing.Graphics

    'The Graphics Context for buffered graphics
    <NonSerialized()> Private pBufferedGraphics As System.Drawing.Graphics

    'The BufferedGraphics assigned to the GDocuments painting error
    <NonSerialized()> Private pBufGfx As System.Drawing.BufferedGraphics

    ''' <summary>
    ''' Print state is not serialized, so it returns to default values after a document is loaded.
    ''' </summary>
    <NonSerialized()> Private m_PrintRectWidth As Double
    <NonSerialized()> Private m_PrintRectHeight As Double
    <NonSerialized()> Private m_MarginBounds As System.Drawing.Rectangle
    <NonSerialized()> Private m_IsPrinting As Boolean
    <NonSerialized()> Private m_DisableCorrection As Boolean
    <NonSerialized()> Private pGrapheditmode As Boolean
    <NonSerialized()> Private pGrapheditmodeDisabled As Boolean

    ''' <summary>
    ''' The viewport corners in CAD and screen units are kept with the document, so a loaded drawing
    ''' can reopen on the same view.
    ''' </summary>
    Private pLLCad As TORTERIOPoint
    Private pURCad As TORTERIOPoint
    Private pLLScreen As System.Drawing.PointF
    Private pURScreen As System.Drawing.PointF

    Private pScreenWidth As Double
    Private pScreenHeight As Double


    Private pCADWidth As Double
    <NonSerialized()> Dim pCADWidthRez As Double
    Private pCADHeight As Double
    <NonSerialized()> Dim pCADHeightRez As Double
    Private pUseBuffer As Boolean


    Private pSelectMode As SelectionModeEnum
    Private pSnapMode As SnapModeEnum

    'LayerManager
    Private pLayerManager As TORTERIOLayerManager
    Private pGraphObjects As TORTERIOHashArrayList
    Private pGeomGroupDefinitions As TORTERIOHashArrayList
    ''' <summary>
    ''' IFC elements are not serialized and have to be rebuilt after loading.
    ''' </summary>
    <NonSerialized()> Private pIfcElements As Dictionary(Of String, TORTERIOIfc.TORTERIOIfcElement)

    'Print informations
    Private pPrintVerfasser As String
    Private pPrintMasstab As String
    Private pPrintInhalt As String
    Private pPrintPLKPos As String
    Private pPrintLogoLU As String
    Private pPrintLogoLO As String
    Private pPrintLogoRO As String
    Private pPrintDescription As String
    Private pPrintPlkWhiteBackGrnd As Boolean
    Private pPrintLogoRU As String
    Private pPrintBorderColor As Color
    Private pPrintFont As System.Drawing.Font
    Private pPrintFontColor As Color

    Private pLastPrinterName As String
    Private pLastPaperFormat As System.Drawing.Printing.PageSettings
    Private pLastLandscape As Boolean


    ''' <summary>
    ''' Public fields that the nullxkorr and nullykorr properties also read and write, so both
    ''' routes change the same value.
    ''' </summary>
    Public pnullxkorr As Double
    Public pnullykorr As Double


    ''' <summary>
    ''' Public field that the ClipRect property also exposes. Neither route copies the array.
    ''' </summary>
    <NonSerialized()> Public pClipRect As TORTERIOPoint()
    'for  rotation 
    <NonSerialized()> Public Rotation As Double
    ''' <summary>
    ''' Rotation data is not serialized, so a loaded document starts with zero rotation and no
    ''' rotation base point.
    ''' </summary>
    <NonSerialized()> Public RotationNullPoint As TORTERIOGeometrics.TORTERIOPoint
    <NonSerialized()> Public RotationNullPointCalc As TORTERIOGeometrics.TORTERIOPoint

    ''' <summary>
    ''' Command state is not serialized, so no command survives loading.
    ''' </summary>
    <NonSerialized()> Private pCMDActive As Boolean
    <NonSerialized()> Private pCMDActiveText As String
    <NonSerialized()> Private pCMDLast As String
    <NonSerialized()> Private pCMDActiveObject As Object
    <NonSerialized()> Private pCMDActiveArgs() As Object
    <NonSerialized()> Private pCMDLastArgs() As Object
    <NonSerialized()> Private pCMDDontCommit As Boolean
    <NonSerialized()> Private pCMDTempObj As Object
    <NonSerialized()> Private pCMDTag As String
    <NonSerialized()> Private pDisplayScale As Double

    ''' <summary>
    ''' Declared WithEvents, so handler methods that name this timer are attached and detached
    ''' automatically when the field is assigned.
    ''' </summary>
    <NonSerialized()> Private WithEvents pToolTipTimer As System.Windows.Forms.Timer
    <NonSerialized()> Private m_QuickInfoDelay As Integer = 500
    <NonSerialized()> Private pDropToolTipTimerEvent As Boolean
    <NonSerialized()> Private pDropNotifySubcribers As Boolean

    ''' <summary>
    ''' Grip points, snap points, selection and found objects are not serialized, so every loaded
    ''' document starts with no selection.
    ''' </summary>
    <NonSerialized()> Private pGripPoints As TORTERIOHashArrayList
    <NonSerialized()> Private pSnapPoints As List(Of ISHGSnapPoint)
    <NonSerialized()> Private pFoundGripPoint As ISHGGripPoint
    <NonSerialized()> Private pSelectedGripPoint As ISHGGripPoint
    <NonSerialized()> Private pSelectedObjects As TORTERIOHashArrayList
    <NonSerialized()> Private pFoundObject As ISHGBase
    <NonSerialized()> Private pDrawableObjects As TORTERIOHashArrayList
    <NonSerialized()> Private pBoundControl As Control
    <NonSerialized()> Private pIfcViewer As IIfcViewer
    <NonSerialized()> Private pRevFrameBasePoint As TORTERIOPoint
    <NonSerialized()> Private pDrawRevFrame As Boolean
    <NonSerialized()> Private pSuspended As Boolean
    <NonSerialized()> Private pOpenedView As TORTERIOView

    'Events
    'Adds and removed by event AddEventHandler
    <NonSerialized()> Private pEventHandlersByKey As Dictionary(Of String, [Delegate])

    ''' <summary>
    ''' The string keys begin with the order number set in SetExternalDrawObjectsDelegate.
    ''' </summary>
    <NonSerialized()> Private pExternalDrawFunctions As Dictionary(Of String, ExternalDrawObjects)


    Private _DrawText As Boolean
    ''' <summary>
    ''' The old CAD corners are kept together with the current ones when the document is saved.
    ''' </summary>
    Private pOldLLCad As TORTERIOPoint
    Private pOldURCad As TORTERIOPoint
    Private m_GridBasePoint As TORTERIOGeometrics.TORTERIOPoint
    Private _GridMinSpacing As Integer
    Private _GridMaxSpacing As Integer
    Private _GridSpacing As Double
    <NonSerialized()> Private m_GridPen As Pen

    <NonSerialized()> Private pDrawOrderSorter As cDrawOrderComp
    <NonSerialized()> Private pDrawOrderSorter2 As DrawOrderGBaseComparer
    <NonSerialized()> Private pShuttingDown As Boolean

    <NonSerialized()> Private pSelectionTransactional As Boolean

    <NonSerialized()> Private pBufferImage As Bitmap
    <NonSerialized()> Private pBufferImageState As BufferImageStateEnum

    <NonSerialized()> Private pMainHWND As IntPtr
    <NonSerialized()> Private pControlHWND As IntPtr

    <NonSerialized()> Private pOverlayDrawMode As OverlayDrawModeEnum
    <NonSerialized()> Private pDrawRange As DrawRangesEnum
    <NonSerialized()> Private pBrushManager As BrushManager
    <NonSerialized()> Private pRotateForm As FRotateGraphObject
#End Region

#Region "ISerializable"

    ''' <summary>
    ''' Creation and last edit details are kept as strings, not as typed dates.
    ''' </summary>
    Private _CreateDateTime As String
    Private _CreateUser As String
    Private _CreateComputer As String
    'Last Edit informations
    Private _AEDateTime As String
    Private _AEUser As String
    Private _AEComputer As String
    Private _AEComment As String
    Friend _AESuspended As Boolean
    Private pSerializedMembers As String

#End Region

#Region "AddEventHandlers"

    ''' <summary>
    ''' The handler is only read here, so ByRef has no effect on the caller's variable.
    ''' </summary>
    Public Sub AddRequestRedrawHandler(ByRef Handler As RequestRedraw)
        Me.AddEventHandler(Handler)
    End Sub

    Public Sub NotifySubscribers(ByVal IRect As RectangleF, Optional ByVal e As RequestRedrawEventArgs = Nothing)
        ' Redraw requests are dropped entirely while DropNotifySubscribers is True, and also when
        ' no handler has been registered yet.
        If Not pDropNotifySubcribers AndAlso pEventHandlersByKey IsNot Nothing AndAlso pEventHandlersByKey.Count > 0 Then
            ' All handler kinds share one dictionary, and each Notify method picks its own kind by
            ' delegate type. Dictionary enumeration gives no guaranteed order between handlers. A
            ' handler that adds or removes handlers during this loop invalidates the enumerator
            ' and throws.
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is RequestRedraw Then
                    ' IRect is used only to build fresh event args. When e is given, it is passed
                    ' on unchanged and IRect is ignored.
                    If e Is Nothing Then
                        CType(lHandler, RequestRedraw).Invoke(Me, New RequestRedrawEventArgs(IRect))
                    Else
                        CType(lHandler, RequestRedraw).Invoke(Me, e)
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub SetToolTipRequestEventHandler(ByRef Handler As ToolTipRequest)
        Me.AddEventHandler(Handler)
    End Sub

    Public Sub NotifyToolTipRequestEventSubscribers(ByVal sender As Object)
        If pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is ToolTipRequest Then
                    ' The caller's sender is passed on, not this document, unlike the other
                    ' notifications.
                    CType(lHandler, ToolTipRequest).Invoke(sender, New EventArgs())
                End If
            Next
        End If
    End Sub

    Public Property DropNotifySubscribers() As Boolean
        Get
            Return pDropNotifySubcribers
        End Get
        Set(ByVal value As Boolean)
            pDropNotifySubcribers = value
        End Set
    End Property

    Public Sub SetSelectionChangedEventhandler(ByRef Handler As SelectionChanged)
        Me.AddEventHandler(Handler)
    End Sub

    Public Sub NotifySelectionChangedSubscribers()
        ' Selection change events are held back while the selection is transactional. Command,
        ' mouse, tooltip and display scale events are not gated this way.
        If Not pSelectionTransactional AndAlso pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is SelectionChanged Then
                    ' UICuesEventArgs with UICues.Changed is the payload every SelectionChanged
                    ' handler receives.
                    CType(lHandler, SelectionChanged).Invoke(Me, New UICuesEventArgs(UICues.Changed))
                End If
            Next
        End If
    End Sub

    Public Sub SetCommandCommitAbortEventHandler(ByVal Handler As CommandCommitAbort)
        Me.AddEventHandler(Handler)
    End Sub

    Public Sub NotifyCommandCommitAbortEventSuibscribers(ByVal e As CommandCommitAbortEventArgs)
        If pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is CommandCommitAbort Then
                    CType(lHandler, CommandCommitAbort).Invoke(Me, e)
                End If
            Next
        End If
    End Sub

    Public Sub NotifyMouseActionEventSubscribers(ByVal e As EngineMouseEventArgs)
        If pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is MouseActionHandler Then
                    CType(lHandler, MouseActionHandler).Invoke(Me, e)
                End If
            Next
        End If
    End Sub

    Public Sub NotifyDisplayScaleChangedSubscribers(ByVal e As EventArgs)
        If pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is DisplayScaleChanged Then
                    CType(lHandler, DisplayScaleChanged).Invoke(Me, e)
                End If
            Next
        End If
    End Sub

    Public Sub NotifyIfcModelLoadedSubscribers()
        ' Suppressed by the same transactional flag as selection changes.
        If Not pSelectionTransactional AndAlso pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is IfcModelLoaded Then
                    CType(lHandler, IfcModelLoaded).Invoke(Me, EventArgs.Empty)
                End If
            Next
        End If
    End Sub

    Public Sub NotifyIfcSelectionChangedSubscribers()
        ' Suppressed by the same transactional flag as selection changes.
        If Not pSelectionTransactional AndAlso pEventHandlersByKey IsNot Nothing Then
            For Each lHandler As [Delegate] In pEventHandlersByKey.Values
                If TypeOf lHandler Is IfcSelectionChanged Then
                    CType(lHandler, IfcSelectionChanged).Invoke(Me, EventArgs.Empty)
                End If
            Next
        End If
    End Sub

    Public Sub AddEventHandler(ByVal Handler As [Delegate])
        If pEventHandlersByKey Is Nothing Then
            pEventHandlersByKey = New Dictionary(Of String, [Delegate])
        End If
        ' Each call stores the handler under a fresh GUID key. Registering the same delegate twice
        ' means it is invoked twice. The key is not returned, so RemoveEventHandler cannot reach
        ' this entry.
        pEventHandlersByKey.Add(Guid.NewGuid().ToString(), Handler)
    End Sub

    Public Sub AddEventHandler(ByVal key As String, ByVal Handler As [Delegate])
        If pEventHandlersByKey Is Nothing Then
            pEventHandlersByKey = New Dictionary(Of String, [Delegate])
        End If
        ' A known key replaces the stored handler instead of adding a second one, so keyed
        ' registration never duplicates a subscriber.
        If pEventHandlersByKey.ContainsKey(key) Then
            pEventHandlersByKey(key) = Handler
            Exit Sub
        End If
        pEventHandlersByKey.Add(key, Handler)
    End Sub

    Public Function ExistEventHandler(ByVal key As String) As Boolean
        If pEventHandlersByKey Is Nothing Then
            ' False also before any handler has ever been added, because the dictionary is created
            ' lazily.
            ExistEventHandler = False
        Else
            ExistEventHandler = pEventHandlersByKey.ContainsKey(key)
        End If
    End Function

    Public Sub RemoveEventHandler(ByVal key As String)
        ' An unknown key, or a dictionary not yet created, is ignored without error.
        If pEventHandlersByKey IsNot Nothing AndAlso pEventHandlersByKey.ContainsKey(key) Then
            pEventHandlersByKey.Remove(key)
        End If
    End Sub

    Public Sub SetExternalDrawObjectsDelegate(ByVal Key As String, ByVal func As ExternalDrawObjects, Optional ByVal Order As Integer = 99)
        ' The stored key is Order & "_" & Key, so Order 99 and Key "Grid" give "99_Grid". The same
        ' Key under another Order is a separate entry, so moving a delegate to a new order needs a
        ' removal under the old one. pExternalDrawFunctions is not serialized and must exist
        ' before this call.
        If pExternalDrawFunctions.ContainsKey(Order & "_" & Key) Then
            ' Passing Nothing removes an existing entry. When no entry exists, the Add below
            ' stores the Nothing as it is.
            If func Is Nothing Then
                pExternalDrawFunctions.Remove(Order & "_" & Key)
                Exit Sub
            End If
            pExternalDrawFunctions(Order & "_" & Key) = func
            Exit Sub
        End If
        pExternalDrawFunctions.Add(Order & "_" & Key, func)
    End Sub

#End Region

#Region "Properties"

    Public Property nullxkorr() As Double
        Get
            Return pnullxkorr
        End Get
        Set(ByVal value As Double)
            pnullxkorr = value
        End Set
    End Property

    Public Property nullykorr() As Double
        Get
            Return pnullykorr
        End Get
        Set(ByVal value As Double)
            pnullykorr = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Graph() As System.Drawing.Graphics
        Get
            Graph = pGraphics
        End Get
        Set(ByVal value As System.Drawing.Graphics)
            pGraphics = value
            ' The assigned context is switched to anti-aliasing at once, so value must not be
            ' Nothing.
            pGraphics.SmoothingMode = SmoothingMode.AntiAlias
        End Set
    End Property

    Public Property UseBuffer() As Boolean
        Get
            Return pUseBuffer
        End Get
        Set(ByVal value As Boolean)
            pUseBuffer = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property BufGfx() As System.Drawing.BufferedGraphics
        Get
            Return pBufGfx
        End Get
        Set(ByVal value As System.Drawing.BufferedGraphics)
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ControlWndHandle() As IntPtr
        Get
            Return pControlHWND
        End Get
        Set(ByVal value As IntPtr)
            pControlHWND = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MainWndHandle() As IntPtr
        Get
            Return pMainHWND
        End Get
        Set(ByVal value As IntPtr)
            pMainHWND = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property IfcViewer() As IIfcViewer
        Get
            Return pIfcViewer
        End Get
        Set(ByVal value As IIfcViewer)
            pIfcViewer = value
        End Set
    End Property

    Public Property GraphEditmode() As Boolean
        Get
            Return pGrapheditmode
        End Get
        Set(ByVal value As Boolean)
            pGrapheditmode = value
        End Set
    End Property

    Public Property GraphEditmodeDisabled() As Boolean
        Get
            Return pGrapheditmodeDisabled
        End Get
        Set(ByVal value As Boolean)
            pGrapheditmodeDisabled = value
        End Set
    End Property

    Public Property DisplayScale() As Double
        Get
            Return pDisplayScale
        End Get
        Set(ByVal value As Double)
            ' Subscribers are told only on a real change. Setting the same value again raises no
            ' event. The comparison is exact, so a tiny floating-point difference still counts as
            ' a change.
            If value <> pDisplayScale Then
                pDisplayScale = value
                Me.NotifyDisplayScaleChangedSubscribers(EventArgs.Empty)
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property LayerManager() As TORTERIOLayerManager
        Get
            LayerManager = pLayerManager
        End Get
    End Property

    Public ReadOnly Property GraphObjects() As TORTERIOHashArrayList
        Get
            ' Returns the drawable subset whenever it holds at least one object, and the full list
            ' only when that subset is empty. pDrawableObjects is not serialized, so it must be
            ' assigned again after loading before this getter runs.
            If pDrawableObjects.Count > 0 Then
                GraphObjects = pDrawableObjects
            Else
                GraphObjects = pGraphObjects
            End If
        End Get
    End Property

    Public ReadOnly Property GeomGroupDefinitions() As TORTERIOHashArrayList
        Get
            Return pGeomGroupDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Exposes the live dictionary. It is Nothing until the first handler is added. Changes made
    ''' through it bypass the add and remove methods.
    ''' </summary>
    Public ReadOnly Property EventHandler() As Dictionary(Of String, [Delegate])
        Get
            Return pEventHandlersByKey
        End Get
    End Property

    Public Property GripPoints() As TORTERIOHashArrayList
        Get
            GripPoints = pGripPoints
        End Get
        Set(ByVal value As TORTERIOHashArrayList)
        End Set
    End Property

    Public Property SelectedGripPoint() As ISHGGripPoint
        Get
            Return pSelectedGripPoint
        End Get
        Set(ByVal value As ISHGGripPoint)
            pSelectedGripPoint = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property SnapPoints() As List(Of ISHGSnapPoint)
        Get
            Return pSnapPoints
        End Get
        Set(ByVal value As List(Of ISHGSnapPoint))
            pSnapPoints = value
        End Set
    End Property

    Public Property SelectedObjects() As TORTERIOHashArrayList
        Get
            Return pSelectedObjects
        End Get
        Set(ByVal value As TORTERIOHashArrayList)
            ' Replaces the list reference only and raises no SelectionChanged. Callers must notify
            ' subscribers themselves.
            pSelectedObjects = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property DrawableObjects() As TORTERIOHashArrayList
        Get
            Return pDrawableObjects
        End Get
    End Property

    Public ReadOnly Property CMDActive() As Boolean
        Get
            Return pCMDActive
        End Get
    End Property

    Public ReadOnly Property CMDLast() As String
        Get
            Return pCMDLast
        End Get
    End Property

    Public ReadOnly Property CMDLastArgs() As Object()
        Get
            Return pCMDLastArgs
        End Get
    End Property

    Public ReadOnly Property CMDActiveObject() As Object
        Get
            Return pCMDActiveObject
        End Get
    End Property

    Public Property Suspended() As Boolean
        Get
            Return pSuspended
        End Get
        Set(ByVal value As Boolean)
            pSuspended = value
        End Set
    End Property

    Public Property SelectionMode() As SelectionModeEnum
        Get
            Return pSelectMode
        End Get
        Set(ByVal value As SelectionModeEnum)
            pSelectMode = value
        End Set
    End Property

    Public Property SnapMode() As SnapModeEnum
        Get
            Return pSnapMode
        End Get
        Set(ByVal value As SnapModeEnum)
            pSnapMode = value
        End Set
    End Property

    Public Property ClipRect() As TORTERIOPoint()
        Get
            Return pClipRect
        End Get
        Set(ByVal value As TORTERIOPoint())
            pClipRect = value
        End Set
    End Property

    Public ReadOnly Property ViewPortScreen() As TORTERIORectangle
        Get
            ' The lower left and upper right screen corners are handed over as the rectangle's two
            ' corner points.
            Return New TORTERIORectangle(pLLScreen.X, pLLScreen.Y, pURScreen.X, pURScreen.Y)
        End Get
    End Property

    Public ReadOnly Property ViewPortCAD() As TORTERIORectangle
        Get
            ' Returns Nothing while either CAD corner is unset. The screen viewport above always
            ' returns a rectangle, because PointF is a value type.
            If pLLCad IsNot Nothing AndAlso pURCad IsNot Nothing Then
                ViewPortCAD = New TORTERIORectangle(pLLCad.X, pLLCad.Y, pURCad.X, pURCad.Y)
            Else
                ViewPortCAD = Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SelectionTransactional() As Boolean
        Get
            Return pSelectionTransactional
        End Get
    End Property

    Public Property BufferImageState() As BufferImageStateEnum
        Get
            Return pBufferImageState
        End Get
        Set(ByVal value As BufferImageStateEnum)
            pBufferImageState = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property QuickInfoDelay() As Integer
        Get
            Return m_QuickInfoDelay
        End Get
        Set(ByVal value As Integer)
            ' Zero or negative delays are ignored and the previous delay is kept.
            If value > 0 Then
                m_QuickInfoDelay = value
            End If
        End Set
    End Property

    Public Property BrushManager() As BrushManager
        Get
            Return pBrushManager
        End Get
        Set(ByVal value As BrushManager)
            pBrushManager = value
        End Set
    End Property

    Public Property PrintRectWidth() As Double
        Get
            Return m_PrintRectWidth
        End Get
        Set(ByVal value As Double)
            m_PrintRectWidth = value
        End Set
    End Property

    Public Property PrintRectHeight() As Double
        Get
            Return m_PrintRectHeight
        End Get
        Set(ByVal value As Double)
            m_PrintRectHeight = value
        End Set
    End Property

    Public Property Marginbounds() As System.Drawing.Rectangle
        Get
            Return m_MarginBounds
        End Get
        Set(ByVal value As System.Drawing.Rectangle)
            m_MarginBounds = value
        End Set
    End Property

    Public Property IsPrinting() As Boolean
        Get
            Return m_IsPrinting
        End Get
        Set(ByVal value As Boolean)
            m_IsPrinting = value
        End Set
    End Property

    Public Property DisableCorrection() As Boolean
        Get
            Return m_DisableCorrection
        End Get
        Set(ByVal value As Boolean)
            m_DisableCorrection = value
        End Set
    End Property

    Public Property OverlayDrawMode() As OverlayDrawModeEnum
        Get
            Return pOverlayDrawMode
        End Get
        Set(ByVal value As OverlayDrawModeEnum)
            pOverlayDrawMode = value
        End Set
    End Property

    Public Property DrawRange() As DrawRangesEnum
        Get
            Return pDrawRange
        End Get
        Set(ByVal value As DrawRangesEnum)
            pDrawRange = value
        End Set
    End Property

#End Region

#Region "Subroutines"

    ''' <summary>
    ''' FileID defaults to 0 when the caller does not give one.
    ''' </summary>
    Public Function ItemsAsDataSet(Optional ByVal FileID As Integer = 0) As DataTable()
        Dim lElements As New DataTable("T_GELEMENTS")
        Dim lLayerTable As New DataTable("T_LAYERS")

        lElements.Columns.Add("GID", GetType(String))
        lElements.Columns.Add("PID", GetType(String))
        lElements.Columns.Add("FileID", GetType(Integer))
        lElements.Columns.Add("GType", GetType(String))
        lElements.Columns.Add("Layer", GetType(String))
        lElements.Columns.Add("FixedScreen", GetType(Boolean))
        lElements.Columns.Add("X", GetType(Double))
        lElements.Columns.Add("Y", GetType(Double))
        lElements.Columns.Add("Z", GetType(Double))

        lLayerTable.Columns.Add("FileID", GetType(Integer))
        lLayerTable.Columns.Add("Name", GetType(String))
        lLayerTable.Columns.Add("Alpha", GetType(Byte))
        lLayerTable.Columns.Add("Color", GetType(Integer))
        lLayerTable.Columns.Add("Frozen", GetType(Boolean))
        lLayerTable.Columns.Add("Inherited", GetType(Boolean))
        lLayerTable.Columns.Add("LineWidth", GetType(Single))
        lLayerTable.Columns.Add("Locked", GetType(Boolean))
        lLayerTable.Columns.Add("ParentLayer", GetType(String))
        lLayerTable.Columns.Add("SystemLayer", GetType(Boolean))

        Dim lLayers As TORTERIOHashArrayList
        Dim lObj As Object
        Dim lRow As DataRow
        Dim lGObj As ISHGBase

        ' Reads pGraphObjects directly, not GraphObjects, so the export always covers every
        ' object, even while a drawable subset is active. Every entry must be an ISHGBase with a
        ' Layer, because the TryCast result is used without a check.
        For Each lObj In pGraphObjects
            lRow = lElements.NewRow()
            lGObj = TryCast(lObj, ISHGBase)
            lRow("GID") = lGObj.Name
            ' Elements are exported flat, so PID is always empty here.
            lRow("PID") = ""
            lRow("FileID") = FileID
            ' Only the runtime type name without its namespace, so types of the same name from
            ' different namespaces look alike.
            lRow("GType") = lObj.GetType().Name
            lRow("Layer") = lGObj.Layer.Name
            lRow("FixedScreen") = lGObj.FixedScreen
            lRow("X") = lGObj.X
            lRow("Y") = lGObj.Y
            lRow("Z") = lGObj.Z
            lElements.Rows.Add(lRow)
        Next

        ' Layers come from the layer manager, not from the object list, so layers without any
        ' objects are exported too.
        lLayers = pLayerManager.GetLayers()

        For Each lLayer As TORTERIOLayer In lLayers
            Dim lLayerRow As DataRow = lLayerTable.NewRow()
            lLayerRow("FileID") = FileID
            lLayerRow("Name") = lLayer.Name
            lLayerRow("Alpha") = lLayer.Alpha
            ' Stored as a signed ARGB integer. Opaque red is &HFFFF0000, which reads as -65536.
            lLayerRow("Color") = lLayer.Color.ToArgb()
            lLayerRow("Frozen") = lLayer.Frozen
            lLayerRow("Inherited") = lLayer.InheritFromParent
            lLayerRow("LineWidth") = lLayer.LineWidth
            lLayerRow("Locked") = lLayer.Locked
            ' Root layers leave ParentLayer as DBNull rather than an empty string.
            If lLayer.ParentLayer IsNot Nothing Then
                lLayerRow("ParentLayer") = lLayer.ParentLayer.Name
            End If
            lLayerRow("SystemLayer") = lLayer.SystemLayer
            lLayerTable.Rows.Add(lLayerRow)
        Next

        ' Elements come first and layers second. FileID is written to every row, so tables of
        ' several files can be merged and told apart.
        Return New DataTable() {lElements, lLayerTable}
    End Function

#End Region

#Region "Methods - Private Functions and Subroutines"

    ''' <summary>
    ''' GetCursorPos fills the point with screen coordinates, not client or CAD coordinates.
    ''' </summary>
    Public Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As Point) As Integer

    Private Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Integer

    ''' <summary>
    '''         Retrieves the window handle to the window that has the specified
    '''         relationship (Z-Order or Owner) to the specified window.
    ''' </summary>
    ''' <param name="hWnd">
    ''' Handle to a window. The window handle retrieved is relative to
    '''             this window, based on the value of the uCmd parameter.
    ''' </param><param name="uCmd">
    ''' Specifies the relationship between the specified window and the window
    '''             whose handle is to be retrieved.
    ''' </param><returns>
    ''' If the function succeeds, the return value is a window handle.
    ''' If no window exists with the specified relationship to the specified
    '''                 window, the return value is NULL. To get extended error information,
    '''                 call Marshal.GetLastWin32Error. This function does not clear the last
    '''                 error information before calling GetNextWindow. So, third party function
    '''                 calls may set the last error. Consequently, the caller of GetNextWindow
    '''                 should call SetLastError(0) before calling GetNextWindow and then call
    '''                 Marshal.GetLastWin32Error if 0 is returned by GetNextWindow.
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindow(ByVal hWnd As IntPtr, ByVal uCmd As UInt32) As IntPtr
    End Function

    ''' <summary>
    '''         Determines the visibility state of the specified window.
    ''' </summary>
    ''' <param name="hwnd"></param>
    ''' <returns>
    ''' If the specified window, its parent window, its parent's parent window,
    '''         and so forth, have the WS_VISIBLE style, the return value is true.
    '''         Otherwise, the return value is false. Because the return value specifies
    '''         whether the window has the WS_VISIBLE style, it may be true even if the
    '''         window is totally obscured by other windows.
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function IsWindowVisible(ByVal hwnd As System.IntPtr) As [Boolean]
    End Function

    ''' <summary>
    '''         Retrieves the dimensions of the bounding rectangle of the specified window. 
    '''         The dimensions are given in screen coordinates that are relative to the 
    '''         upper-left corner of the screen.
    ''' </summary>
    ''' <param name="hWnd">
    ''' Handle to the window.
    ''' </param>
    ''' <param name="lpRect">
    ''' Pointer to a RECT structure that receives the screen coordinates of 
    '''         the upper-left and lower-right corners of the window.
    ''' </param>
    ''' <returns>
    ''' If the function succeeds, the return value is true.<br/>
    ''' If the function fails, the return value is false. To get extended error 
    '''         information, call GetLastWin32Error.
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll",
        SetLastError:=True)>
    Private Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    ''' <summary>
    '''         Determines whether the specified point lies in the specified region.
    ''' </summary>
    ''' <param name="hrgn">
    ''' Handle to the region to examine.
    ''' </param>
    ''' <param name="X">
    ''' Specifies the x-coordinate of the point.
    ''' </param>
    ''' <param name="Y">
    ''' Specifies the y-coordinate of the point.
    ''' </param>
    <Runtime.InteropServices.DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function PtInRegion(ByVal hrgn As IntPtr, ByVal X As Int32, ByVal Y As Int32) _
    As Boolean
    End Function

    ''' <summary>
    '''         Retrieves a region's bounding box. The bounding box is the smallest rectangle 
    '''         that completely encloses the region.
    ''' </summary>
    ''' <param name="hrgn">
    ''' Handle to the region.
    ''' </param>
    ''' <param name="lprc">
    ''' Pointer to the RECT structure that is to receive the bounding box coordinates.
    ''' </param>
    ''' <returns>
    ''' The return value specifies the region's complexity and can be one of the following values. <br/>
    ''' ERROR = 0<br/>
    ''' NULLREGION = 1<br/>
    ''' SIMPLEREGION = 2<br/>
    ''' COMPLEXREGION = 3
    ''' </returns>
    <Runtime.InteropServices.DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function GetRgnBox(ByVal hrgn As IntPtr, ByRef lprc As RECT) As Int32
    End Function
    ''' <summary>
    '''         The GetTopWindow function examines the Z order of the child windows associated 
    '''         with a specified parent window and retrieves a handle to the child window at 
    '''         the top of the Z order. The function searches only the child windows of the 
    '''         specified parent window; it does not search descendant windows.
    ''' </summary>
    ''' <param name="hwnd">
    ''' Window handle to the parent window whose child windows are to be examined. 
    '''         If this parameter is NULL, the function returns a handle to the window at 
    '''         the top of the Z order.
    ''' </param>
    ''' <returns>
    ''' If a child window exists, the return value is the topmost child window. 
    '''         If the window identified by hWndParent has no child windows, the return value 
    '''         is NULL.
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetTopWindow(
        ByVal hwnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    '''         The GetNextWindow function retrieves a handle to the next or previous window in the Z-Order.
    ''' Windows are ordered in a Z series, the bottom most window is the first window in the series while 
    ''' the top most window is the last window in the series. GetNextWindow can be used to retrieve the next/previous 
    ''' window in the series.
    ''' </summary>
    ''' <param name="hWnd">Handle to the window.</param>
    ''' <param name="wFlag">
    ''' [in] Specifies whether the function returns a handle to the next window or the previous window. 
    ''' </param>
    ''' <returns>
    ''' Type: Type: HWND
    ''' If the function succeeds, the return value is a window HANDLE.
    ''' If no window exists, the return value is NULL.To get extended error information, call GetLastError.
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32", EntryPoint:="GetWindow", ExactSpelling:=True, SetLastError:=True)>
    Private Shared Function GetNextWindow(
        ByVal hWnd As IntPtr,
        ByVal wFlag As Integer) As IntPtr
    End Function
    ''' <summary>
    '''         Copies the text of the specified window's title bar (if it has one) into a 
    '''         buffer. If the specified window is a control, the text of the control is 
    '''         copied. However, GetWindowText cannot retrieve the text of a control in another application.
    ''' </summary>
    ''' <param name="hwnd">
    ''' Handle to the window or control containing the text.
    ''' </param>
    ''' <param name="lpString">
    ''' Long pointer to the buffer that will receive the text. If the string 
    '''         is as long or longer than the buffer, the string is truncated and terminated 
    '''         with a null character.
    ''' </param>
    ''' <param name="cch">
    ''' Maximum number of characters to copy to the buffer, including the 
    '''         null character. If the text exceeds this limit, it is truncated.
    ''' </param>
    ''' <returns>
    ''' Type: int
    ''' If the function succeeds, the return value is the length, in characters, of the copied string, 
    '''         not including the terminating null character. If the window has no title bar or text, 
    '''         if the title bar is empty, or if the window or control handle is invalid, 
    '''         the return value is zero. To get extended error information, call GetLastWin32Error.     
    '''         This function cannot retrieve the text of an edit control in another 
    '''         application. 
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindowText(
        ByVal hwnd As IntPtr,
        ByVal lpString As Text.StringBuilder,
        ByVal cch As Integer) As Integer
    End Function
    ''' <summary>
    '''         The GetWindowTextLength function retrieves the length, in characters, 
    '''         of the specified window's title bar text (if the window has a title bar). 
    '''         If the specified window is a control, the function retrieves the length 
    '''         of the text within the control. However, GetWindowTextLength cannot retrieve
    '''         the length of the text of an edit control in another application.
    ''' </summary>
    ''' <param name="hwnd">
    ''' Handle to the window or control.
    ''' </param>
    ''' <returns>
    ''' Type: int
    ''' If the function succeeds, the return value is the length, in characters, of the text. 
    '''         Under certain conditions, this value may actually be greater than the length 
    '''         of the text. 
    '''         If the window has no text, the return value is zero. To get extended error 
    '''         information, call GetLastWin32Error.
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindowTextLength(
        ByVal hwnd As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' The GetClassName function retrieves the name of the class to which the specified window belongs.
    ''' </summary>
    ''' <param name="hWnd">
    ''' [in] Handle to the window and, indirectly, the class to which the window belongs.
    ''' </param>
    ''' <param name="lpClassName">
    ''' [out] Pointer to the buffer that is to receive the class name string.
    ''' </param>
    ''' <param name="nMaxCount">
    ''' [in] Specifies the length, in characters, of the buffer pointed to by the lpClassName parameter.
    ''' The class name string is truncated if it is longer than the buffer.
    ''' </param>
    ''' <returns>If the function succeeds, the return value is the number of characters copied to the buffer, not 
    ''' including the terminating null character. If the function fails, the return value is 0.
    '''         To get extended error information, call GetLastError. 
    ''' </returns>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function GetClassName(ByVal hWnd As System.IntPtr, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function
#End Region

End Class
End Namespace
