Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Namespace TORTERIODocuments

    ''' <summary>
    ''' Pens and brushes for one draw pass. An element with its own colour (ColorInt not 0) is
    ''' drawn in it, otherwise in its layer's colour and alpha; the pen width is the layer's line
    ''' width. Equal pens and brushes are made once and freed together by Dispose.
    ''' </summary>
    Public Class BrushManager
        Implements IDisposable

        Private pDocument As ISHGDocument
        Private pPens As New Dictionary(Of String, Pen)
        Private pBrushes As New Dictionary(Of Integer, Brush)

        Public Sub New(ByVal document As ISHGDocument)
            pDocument = document
        End Sub

        Public Function GetPenForElement(ByVal element As ISHGBase) As Pen
            Dim tColor As Color = ColorOf(element)
            Dim tWidth As Single = If(element.Layer Is Nothing, 1.0F, element.Layer.LineWidth)
            Dim tKey As String = tColor.ToArgb() & "_" & tWidth
            If Not pPens.ContainsKey(tKey) Then
                pPens.Add(tKey, New Pen(tColor, tWidth))
            End If
            Return pPens(tKey)
        End Function

        ''' <summary>For filled shapes.</summary>
        Public Function GetBrushForElement(ByVal element As ISHGBase) As Brush
            Dim tColor As Color = ColorOf(element)
            If Not pBrushes.ContainsKey(tColor.ToArgb()) Then
                pBrushes.Add(tColor.ToArgb(), New SolidBrush(tColor))
            End If
            Return pBrushes(tColor.ToArgb())
        End Function

        Private Shared Function ColorOf(ByVal element As ISHGBase) As Color
            If element.ColorInt <> 0 Then Return Color.FromArgb(element.ColorInt)
            If element.Layer Is Nothing Then Return Color.Black
            Return Color.FromArgb(element.Layer.Alpha, element.Layer.Color)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each tPen As Pen In pPens.Values
                tPen.Dispose()
            Next
            For Each tBrush As Brush In pBrushes.Values
                tBrush.Dispose()
            Next
            pPens.Clear()
            pBrushes.Clear()
        End Sub

    End Class

End Namespace
