Imports TORTERIO.BeldeTo.TORTERIODocuments

''' <summary>
''' Tells whether other windows of the main window lie over the drawing control, by the rule of
''' ISHGDocument.IsWindowOverlapped.
''' </summary>
Public Class WindowOverlappedHelper

    ''' <summary>
    ''' True when a window lies over the control, or when the control is not among the main
    ''' window's visible children at all.
    ''' </summary>
    Public Shared Function IsOverlapped(ByVal controlHwnd As IntPtr, ByVal mainHwnd As IntPtr) As Boolean
        Dim tWindows As Dictionary(Of String, TreeNode) = ChildWindows(mainHwnd)
        Return Not tWindows.ContainsKey(controlHwnd.ToString) OrElse OverlappingTitles(controlHwnd, tWindows).Count > 0
    End Function

    ''' <summary>
    ''' The titles of the windows that lie over the control.
    ''' </summary>
    Public Shared Function GetOverlappedWindows(ByVal controlHwnd As IntPtr, ByVal mainHwnd As IntPtr) As List(Of String)
        Return OverlappingTitles(controlHwnd, ChildWindows(mainHwnd))
    End Function

    Private Shared Function ChildWindows(ByVal mainHwnd As IntPtr) As Dictionary(Of String, TreeNode)
        Dim tWindows As New Dictionary(Of String, TreeNode)
        ISHGDocument.GetChildWindowList(mainHwnd, 0, tWindows)
        Return tWindows
    End Function

    ''' <summary>
    ''' A window counts when it is above level 0, no deeper than the control, not the control
    ''' itself, and its screen rectangle meets the control's.
    ''' </summary>
    Private Shared Function OverlappingTitles(ByVal controlHwnd As IntPtr, ByVal windows As Dictionary(Of String, TreeNode)) As List(Of String)
        Dim tTitles As New List(Of String)
        If windows.ContainsKey(controlHwnd.ToString) Then
            Dim tCtrlLevel As Integer = CInt(Val(windows(controlHwnd.ToString).Text))
            Dim tBounds As RectangleF = ISHGDocument.GetWindowRectF(controlHwnd)
            For Each tNode As TreeNode In windows.Values
                If Val(tNode.Text) > 0 AndAlso Val(tNode.Text) <= tCtrlLevel AndAlso tNode.Name <> controlHwnd.ToString _
                    AndAlso CType(tNode.Tag, RectangleF).IntersectsWith(tBounds) Then
                    tTitles.Add(tNode.ImageKey)
                End If
            Next
        End If
        Return tTitles
    End Function

End Class
