Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOCollections

Namespace TORTERIOLayers

    ''' <summary>
    ''' The layers of a document by name. A new manager holds layer "0", which is current.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOLayerManager
        Implements IObjectSyncInfo

        Private pLayers As New TORTERIOHashArrayList
        Private pCurrentLayer As TORTERIOLayer
        Private _AEDateTime As String
        Private _AEComment As String
        <NonSerialized()> Private _AESuspended As Boolean

        Public Sub New()
            pCurrentLayer = GetLayer("0")
        End Sub

        Public ReadOnly Property CurrentLayer() As TORTERIOLayer
            Get
                Return pCurrentLayer
            End Get
        End Property

        Public Function GetLayers() As TORTERIOHashArrayList
            Return pLayers
        End Function

        ''' <summary>
        ''' The layer of that name. A name not known yet gets a new layer, and the change is
        ''' stamped unless stamping is suspended.
        ''' </summary>
        Public Function GetLayer(ByVal name As String) As TORTERIOLayer
            If Not pLayers.ContainsKey(name) Then
                pLayers.Add(New TORTERIOLayer(name), name)
                If Not _AESuspended Then _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            End If
            Return CType(pLayers(name), TORTERIOLayer)
        End Function

#Region " Interfaces "
        Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
            _AEComment = Comment
        End Sub

        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub

        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub
#End Region

    End Class

End Namespace
