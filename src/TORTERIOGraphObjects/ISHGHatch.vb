Imports System.Drawing.Drawing2D

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A closed area filled with a hatch pattern. BlockName names the pattern: a HatchStyle name
    ''' such as "Cross" is used as it is, any other name gives diagonal lines.
    ''' </summary>
    <Serializable()>
    Public Class ISHGHatch
        Inherits ISHGPolyLine

        Public Sub New(ByVal Name As String, ByVal BlockName As String)
            MyBase.New(Name, "HATCH")
            Me.BlockName = BlockName
            Closed = True
            Filled = True
        End Sub

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Hatch
            End Get
        End Property

        ''' <summary>The pattern in the hatch's colour on a transparent ground.</summary>
        Protected Overrides Sub FillArea(ByVal g As Graphics, ByVal points() As PointF)
            Dim tStyle As HatchStyle
            If Not [Enum].TryParse(BlockName, True, tStyle) Then tStyle = HatchStyle.ForwardDiagonal
            Using tBrush As New HatchBrush(tStyle, Document.BrushManager.GetPenForElement(Me).Color, Color.Transparent)
                g.FillPolygon(tBrush, points)
            End Using
        End Sub

    End Class

End Namespace
