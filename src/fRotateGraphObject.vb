' Implements a small rotate dialog that turns the document's active object by the angle typed or
' spun into numRot, measured from StartAngle. Every value change or key release re-applies the
' rotation through RotateDelta and asks the document's subscribers to redraw. OK calls
' RotateEnd(False), while Cancel calls RotateDelta(0) and then RotateEnd(True). Both then redraw
' and close. Document must be set before the form loads, because every handler reads its
' CMDActiveObject.
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIODocuments

Public Class FRotateGraphObject

#Region "Properties"
    Private _Document As ISHGDocument
    Private _BoundControl As Control
    Private _StartAngle As Double

    Public Property Document() As ISHGDocument
        Get
            Return _Document
        End Get
        Set(ByVal value As ISHGDocument)
            _Document = value
        End Set
    End Property

    Public Property BoundControl() As Control
        Get
            Return _BoundControl
        End Get
        Set(ByVal value As Control)
            _BoundControl = value
        End Set
    End Property

    Public Property StartAngle() As Double
        Get
            Return _StartAngle
        End Get
        Set(ByVal value As Double)
            _StartAngle = value
        End Set
    End Property

#End Region
    
    Private Sub FRotateGraphObject_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim pt As Drawing.Point = Cursor.Position
        ' Puts the form's left edge one form width right of the cursor and centres it vertically
        ' on the cursor. For example, a cursor at (100,200) and a 150x80 form give a location of
        ' (250,160).
        Me.Location = New Drawing.Point(pt.X + Me.Width, CInt(pt.Y - Me.Height / 2))
        numRot.Focus()
        ' Selects the spinner's text so that typing replaces the current value.
        numRot.Select(0, 100)
    End Sub

#Region " Value Changed "
    Private Sub numRot_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numRot.ValueChanged
        ValueChanged()
    End Sub

    Private Sub numRot_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles numRot.KeyPress
    End Sub

    Private Sub numRot_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles numRot.KeyUp
        ValueChanged()
    End Sub


    ''' <summary>
    ''' Acts only when the active object is a group instance, attribute or script icon, so other
    ''' objects are left unrotated.
    ''' </summary>
    Private Sub ValueChanged()

        If TypeOf Document.CMDActiveObject Is ISHGGroupInstance OrElse _
            TypeOf Document.CMDActiveObject Is ISHGAttribute OrElse _
            TypeOf Document.CMDActiveObject Is ISHGScriptIcon Then


            Dim oGraphObject As ISHGBase
            oGraphObject = CType(Document.CMDActiveObject, ISHGBase)

            If TypeOf oGraphObject Is ISHGAttribute Then
                ' Attributes get the opposite sign. With StartAngle 30 and a spinner value of 45,
                ' an attribute receives -15, while the other two types receive 15 on the next
                ' line.
                oGraphObject.RotateDelta(CDbl(-numRot.Value) + Me.StartAngle)

            Else
                oGraphObject.RotateDelta(CDbl(numRot.Value) - Me.StartAngle)
            End If

            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))
        End If
    End Sub
#End Region

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        If TypeOf Document.CMDActiveObject Is ISHGGroupInstance OrElse _
            TypeOf Document.CMDActiveObject Is ISHGAttribute OrElse _
            TypeOf Document.CMDActiveObject Is ISHGScriptIcon Then


            Dim oGraphObject As ISHGBase
            oGraphObject = CType(Document.CMDActiveObject, ISHGBase)

            ' OK and Cancel close the dialog only for the three handled types, so for any other
            ' active object the form stays open.
            oGraphObject.RotateEnd(False)

            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))


            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        If TypeOf Document.CMDActiveObject Is ISHGGroupInstance OrElse _
           TypeOf Document.CMDActiveObject Is ISHGAttribute OrElse _
            TypeOf Document.CMDActiveObject Is ISHGScriptIcon Then


            Dim oGraphObject As ISHGBase
            oGraphObject = CType(Document.CMDActiveObject, ISHGBase)

            ' Cancel first passes a delta of zero, then ends the rotation with True instead of the
            ' False used by OK.
            oGraphObject.RotateDelta(0)
            oGraphObject.RotateEnd(True)

            Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("numRot_ValueChanged"))

            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If

    End Sub

End Class
