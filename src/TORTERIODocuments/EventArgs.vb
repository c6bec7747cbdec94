Namespace TORTERIODocuments

    Public Class RequestRedrawEventArgs
        Inherits EventArgs

        ''' <summary>The area to redraw, in screen units.</summary>
        Public ReadOnly Property Rect As RectangleF
        ''' <summary>Who asked for the redraw, e.g. "AddGraphObject".</summary>
        Public ReadOnly Property Reason As String

        Public Sub New(ByVal rect As RectangleF)
            Me.Rect = rect
        End Sub

        Public Sub New(ByVal reason As String)
            Me.Reason = reason
        End Sub

    End Class

    Public Class CommandCommitAbortEventArgs
        Inherits EventArgs

        ''' <summary>The command that was active, or DrawCommands.BeforeDelete.</summary>
        Public ReadOnly Property ActiveCommand As String
        ''' <summary>The command that ended or interrupted it.</summary>
        Public ReadOnly Property Command As String
        ''' <summary>The object the command worked on; the deleted objects for BeforeDelete.</summary>
        Public ReadOnly Property ActiveObject As Object
        Public ReadOnly Property Args As Object()
        Public ReadOnly Property Aborted As Boolean

        Public Sub New(ByVal activeCommand As String, ByVal command As String, ByVal activeObject As Object, ByVal args As Object(), ByVal aborted As Boolean)
            Me.ActiveCommand = activeCommand
            Me.Command = command
            Me.ActiveObject = activeObject
            Me.Args = args
            Me.Aborted = aborted
        End Sub

    End Class

    ''' <summary>
    ''' The mouse event as the document received it, with what the document made of it.
    ''' </summary>
    Public Class EngineMouseEventArgs
        Inherits MouseEventArgs

        Public Enum MouseAction
            Move
            Click
            Down
            DblClick
        End Enum

        Public ReadOnly Property Action As MouseAction

        Public Sub New(ByVal e As MouseEventArgs, ByVal action As MouseAction)
            Me.New(e.Button, e.Clicks, e.X, e.Y, e.Delta, action)
        End Sub

        Public Sub New(ByVal button As MouseButtons, ByVal clicks As Integer, ByVal x As Integer, ByVal y As Integer, ByVal delta As Integer, ByVal action As MouseAction)
            MyBase.New(button, clicks, x, y, delta)
            Me.Action = action
        End Sub

    End Class

    Public Class ExternalDrawObjectsEventArgs
        Inherits EventArgs

        ''' <summary>The Graphics the document is drawing into.</summary>
        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property OverlayDrawMode As ISHGDocument.OverlayDrawModeEnum

        Public Sub New(ByVal g As Graphics, ByVal mode As ISHGDocument.OverlayDrawModeEnum)
            Me.Graphics = g
            Me.OverlayDrawMode = mode
        End Sub

    End Class

End Namespace
