Namespace TORTERIODocuments

    ' The notifications of ISHGDocument. Each is registered with AddEventHandler and picked out
    ' by its delegate type when the document notifies.

    ''' <summary>The sender is the document.</summary>
    Public Delegate Sub RequestRedraw(ByVal sender As Object, ByVal e As RequestRedrawEventArgs)

    ''' <summary>The sender is the object under the cursor, not the document.</summary>
    Public Delegate Sub ToolTipRequest(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>Receives UICuesEventArgs with UICues.Changed.</summary>
    Public Delegate Sub SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Delegate Sub CommandCommitAbort(ByVal sender As Object, ByVal e As CommandCommitAbortEventArgs)

    Public Delegate Sub MouseActionHandler(ByVal sender As Object, ByVal e As EngineMouseEventArgs)

    Public Delegate Sub DisplayScaleChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Delegate Sub IfcModelLoaded(ByVal sender As Object, ByVal e As EventArgs)

    Public Delegate Sub IfcSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Draws the host's own content under (keys with DRAW_UNDER_) or over the document's objects.
    ''' </summary>
    Public Delegate Sub ExternalDrawObjects(ByVal sender As Object, ByVal e As ExternalDrawObjectsEventArgs)

End Namespace
