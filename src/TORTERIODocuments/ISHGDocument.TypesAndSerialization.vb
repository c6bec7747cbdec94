Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOCollections

Namespace TORTERIODocuments

    Partial Public Class ISHGDocument
        Implements ISerializable, IDeserializationCallback, IObjectSyncInfo

#Region " Types "

        ''' <summary>
        ''' The commands of ExcecuteCmd. Each is its own name as text.
        ''' </summary>
        Public Class DrawCommands
            Public Const Abort As String = "Abort"
            Public Const Commit As String = "Commit"
            Public Const BeforeDelete As String = "BeforeDelete"
            Public Const Delete As String = "Delete"
            Public Const Copy As String = "Copy"
            Public Const Move As String = "Move"
            Public Const Rotate As String = "Rotate"
            Public Const GripPointMove As String = "GripPointMove"
            Public Const CopyThemeVals As String = "CopyThemeVals"
            Public Const PointId As String = "PointId"
            Public Const PolyLine As String = "PolyLine"
            Public Const Area As String = "Area"
            Public Const FilledArea As String = "FilledArea"
            Public Const Mea_PolyLine As String = "Mea_PolyLine"
            Public Const Mea_Angle As String = "Mea_Angle"
            Public Const Mea_Area As String = "Mea_Area"
            Public Const Mea_AreaFilled As String = "Mea_AreaFilled"
            Public Const Circle As String = "Circle"
            Public Const FilledCircle As String = "FilledCircle"
            Public Const Text As String = "Text"
            Public Const Symbol As String = "Symbol"
            Public Const SymbolBlock As String = "SymbolBlock"
        End Class

        Public Enum SelectionModeEnum
            SingeSelection
            MultiSelection
        End Enum

        ''' <summary>
        ''' Grid and the angle steps of the rotate command are switched on here; GMN_INS and INT tell
        ''' the kinds of snap points apart.
        ''' </summary>
        <Flags()>
        Public Enum SnapModeEnum
            None = 0
            Grid = 1
            GMN_INS = 2
            INT = 4
            AngleSnap1 = 8
            AngleSnap5 = 16
            AngleSnap10 = 32
            AngleSnap15 = 64
        End Enum

        ''' <summary>What Draw paints. The default draws the objects and the external functions.</summary>
        Public Enum DrawRangesEnum
            GraphicsAndExternal = 0
            Graphics = 1
            External = 2
        End Enum

        Public Enum BufferImageStateEnum
            NULL
            SHOULDBECREATED
            PRESENT
            NULL_DueOverlapped
        End Enum

        ''' <summary>Handed to the external draw functions.</summary>
        Public Enum OverlayDrawModeEnum
            Normal
        End Enum

        ''' <summary>The Win32 RECT, in screen units.</summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

#End Region

#Region " ISerializable "

        ''' <summary>
        ''' Writes the serializable fields, less what the save filters leave out: the objects with
        ''' DontSaveGObj, the group definitions with DontSaveGeomDefsObjs, the layer manager with
        ''' DontSaveInnerLayermanager. Only objects whose CanSerialize is True are written, and with
        ''' Layer2Save set only those on that layer. pSerializedMembers names the fields written.
        ''' </summary>
        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            Dim tNames As New List(Of String)
            For Each tField As FieldInfo In FormatterServices.GetSerializableMembers(GetType(ISHGDocument), context)
                Dim tValue As Object = tField.GetValue(Me)
                Select Case tField.Name
                    Case NameOf(pGraphObjects)
                        If pDontSaveGObjs Then Continue For
                        tValue = ObjectsToSave()
                    Case NameOf(pGeomGroupDefinitions)
                        If pDontSaveGeomDefsObjs Then Continue For
                    Case NameOf(pLayerManager)
                        If pDontSaveInnerLayermanager Then Continue For
                    Case NameOf(pSerializedMembers)
                        Continue For
                End Select
                ' Static locals of the drawing methods are compiler fields; they are not saved.
                If tField.Name.Contains("$") Then Continue For
                info.AddValue(tField.Name, tValue)
                tNames.Add(tField.Name)
            Next
            pSerializedMembers = String.Join(";", tNames)
            info.AddValue(NameOf(pSerializedMembers), pSerializedMembers)
        End Sub

        Private Function ObjectsToSave() As TORTERIOHashArrayList
            Dim tObjects As New TORTERIOHashArrayList
            For Each tObj As ISHGBase In pGraphObjects
                If tObj.CanSerialize AndAlso (String.IsNullOrEmpty(pLayer2Save) OrElse tObj.LayerName = pLayer2Save) Then
                    tObjects.Add(tObj, tObj.Name)
                End If
            Next
            Return tObjects
        End Function

        ''' <summary>
        ''' Reads the fields pSerializedMembers names. Lists and the layer manager left out by the
        ''' save filters start empty.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            pSerializedMembers = info.GetString(NameOf(pSerializedMembers))
            For Each tName As String In pSerializedMembers.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim tField As FieldInfo = GetType(ISHGDocument).GetField(tName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                tField.SetValue(Me, info.GetValue(tName, tField.FieldType))
            Next
            If pGraphObjects Is Nothing Then pGraphObjects = New TORTERIOHashArrayList()
            If pGeomGroupDefinitions Is Nothing Then pGeomGroupDefinitions = New TORTERIOHashArrayList()
            If pLayerManager Is Nothing Then NewLayerManager()
        End Sub

        ''' <summary>
        ''' Runs once the whole document is read: the lists that are not saved are made, and every
        ''' object gets this document and takes its layer from this layer manager.
        ''' </summary>
        Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
            InitAfterDeserialize()
            For Each tObj As ISHGBase In pGraphObjects.Cast(Of ISHGBase)().Concat(pGeomGroupDefinitions.Cast(Of ISHGBase)())
                Dim tLayerName As String = tObj.LayerName
                tObj.Document = Me
                tObj.LayerName = tLayerName
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Ends the Rotate command when its dialog closes. The angle polyline leaves the object's
        ''' MeasureObjects and the document; OK commits the command, any other close aborts it. Either
        ''' way the command lets go of its object.
        ''' </summary>
        Private Sub RotationFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
            Dim tBase As ISHGBase = TryCast(pCMDActiveObject, ISHGBase)
            If tBase IsNot Nothing AndAlso tBase.MeasureObjects IsNot Nothing AndAlso tBase.MeasureObjects.ContainsKey("AnglePoly") Then
                pGraphObjects.Remove(CType(tBase.MeasureObjects("AnglePoly"), ISHGBase).Name)
                tBase.MeasureObjects.Remove("AnglePoly")
            End If
            If pRotateForm.DialogResult = DialogResult.OK Then
                ExcecuteCmd(DrawCommands.Commit)
            Else
                ExcecuteCmd(DrawCommands.Abort)
            End If
            pCMDActiveObject = Nothing
            pRotateForm = Nothing
            NotifySubscribers(Nothing, New RequestRedrawEventArgs("RotationFormClosed"))
        End Sub

    End Class

End Namespace
