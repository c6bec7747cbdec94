''' <summary>
''' A document with the view the tests share: CAD (0, 0)-(200, 150) on an 800 x 600 screen, so one
''' CAD unit is 4 screen units.
''' </summary>
Friend Module TestDocument

    Friend Function NewDocument() As ISHGDocument
        Dim tDoc As New ISHGDocument()
        tDoc.SetViewPortCAD(0, 0, 200, 150)
        tDoc.SetViewPortScreen(New PointF(0, 0), New PointF(800, 600))
        Return tDoc
    End Function

    Friend Function LeftButton() As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
    End Function

    ''' <summary>Hover, then click, at a CAD point, as the host does.</summary>
    Friend Sub ClickAt(ByVal doc As ISHGDocument, ByVal x As Double, ByVal y As Double)
        Dim tP As New TORTERIOPoint(x, y)
        doc.MouseMove(doc.TransformPoint(tP), LeftButton(), Nothing)
        doc.MouseClick(tP, LeftButton(), False)
    End Sub

    ''' <summary>Starts Move or Copy on the selection, picks at a CAD point and drags to another.</summary>
    Friend Sub DragSelection(ByVal doc As ISHGDocument, ByVal command As String, ByVal pick As TORTERIOPoint, ByVal dragTo As TORTERIOPoint)
        doc.ExcecuteCmd(command)
        doc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
        ClickAt(doc, pick.X, pick.Y)
        doc.MouseMove(doc.TransformPoint(dragTo), LeftButton(), Nothing)
    End Sub

    ''' <summary>
    ''' Within half a CAD unit: a point that went to the screen and back carries the fixed offset
    ''' TransformPoint adds, a quarter unit here.
    ''' </summary>
    Friend Sub AssertNear(ByVal expected As Double, ByVal actual As Double)
        Assert.InRange(actual, expected - 0.5, expected + 0.5)
    End Sub

    ''' <summary>The document drawn on white.</summary>
    Friend Function Render(ByVal doc As ISHGDocument) As Bitmap
        Dim tBitmap As New Bitmap(800, 600)
        Using tG As Graphics = Graphics.FromImage(tBitmap)
            tG.Clear(Color.White)
            doc.Draw(tG)
        End Using
        Return tBitmap
    End Function

    ''' <summary>True when some pixel within 2 screen units of the CAD point is not white.</summary>
    Friend Function InkAt(ByVal bitmap As Bitmap, ByVal doc As ISHGDocument, ByVal x As Double, ByVal y As Double) As Boolean
        Dim tP As PointF = doc.TransformPoint(New TORTERIOPoint(x, y))
        For dx As Integer = -2 To 2
            For dy As Integer = -2 To 2
                If bitmap.GetPixel(CInt(tP.X) + dx, CInt(tP.Y) + dy).ToArgb() <> Color.White.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

End Module
