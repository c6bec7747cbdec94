Namespace TORTERIODocuments

    ''' <summary>
    ''' Last-edit stamps ("AE") shared by the document, its objects and the layer manager. While
    ''' suspended, changes leave the stamp untouched.
    ''' </summary>
    Public Interface IObjectSyncInfo
        Sub SetAEComment(ByVal Comment As String)
        Sub SuspendAE()
        Sub ResumeAE()
    End Interface

End Namespace
