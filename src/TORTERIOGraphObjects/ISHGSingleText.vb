Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' One line of text standing on its point, turned by Rotation (degrees). CadHeight is the
    ''' letter height in CAD units.
    ''' </summary>
    <Serializable()>
    Public Class ISHGSingleText
        Inherits ISHGBase

        Public Enum TextTypes
            Text
            Attribute
        End Enum

        Private Const FontName As String = "Arial"

        Private pText As String
        Private pCadHeight As Double
        Protected pTextType As TextTypes = TextTypes.Text
        ''' <summary>Where the text stood when a block rotation started.</summary>
        <NonSerialized()> Private pOrgBasePoint As TORTERIOPoint

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String)
            Me.New(Name, "STEXT", Point, Text)
        End Sub

        Protected Sub New(ByVal Name As String, ByVal typeName As String, ByVal Point As TORTERIOPoint, ByVal Text As String)
            MyBase.New(Name, typeName)
            SetPoint(Point)
            pText = Text
        End Sub

        Public Property Text() As String
            Get
                Return pText
            End Get
            Set(ByVal value As String)
                pText = value
                SetAEInfo()
            End Set
        End Property

        Public Property CadHeight() As Double
            Get
                Return pCadHeight
            End Get
            Set(ByVal value As Double)
                pCadHeight = value
            End Set
        End Property

        Public ReadOnly Property TextType() As TextTypes
            Get
                Return pTextType
            End Get
        End Property

        Public Property OrgBasePoint() As TORTERIOPoint
            Get
                Return pOrgBasePoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                pOrgBasePoint = value
            End Set
        End Property

        ''' <summary>There is a text and a height to draw it with.</summary>
        Public ReadOnly Property IsTextDrawable() As Boolean
            Get
                Return Not String.IsNullOrEmpty(pText) AndAlso pCadHeight > 0
            End Get
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.SingleText
            End Get
        End Property

        ''' <summary>The letter height on screen; inside a block scaled by the block.</summary>
        Protected Overridable Function ScreenHeight() As Single
            Return CSng(Document.TransformDist2d(pCadHeight) * If(Matrix Is Nothing, 1, System.Math.Abs(Matrix.ScaleY)))
        End Function

        ''' <summary>The rotation on screen in degrees; inside a block the block's rotation is added.</summary>
        Private Function ScreenRotation() As Double
            Return Rotation + If(Matrix Is Nothing, 0, Matrix.RotateAngle)
        End Function

        ''' <summary>Drawn with GDI+ in the element's colour.</summary>
        Public Overrides Sub Draw(ByVal g As Graphics)
            Dim tHeight As Single = ScreenHeight()
            If Not IsTextDrawable OrElse tHeight < 1 Then Exit Sub
            Dim tPoint As PointF = ToScreen(Me)
            Dim tState As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(tPoint.X, tPoint.Y)
            g.RotateTransform(-CSng(ScreenRotation()))
            Using tFont As New Font(FontName, tHeight, FontStyle.Regular, GraphicsUnit.Pixel)
                g.DrawString(pText, tFont, Document.BrushManager.GetBrushForElement(Me), 0, -tHeight)
            End Using
            g.Restore(tState)
        End Sub

        ''' <summary>Drawn with GDI through the renderer, as the texts of blocks are.</summary>
        Public Overloads Sub Draw(ByVal ntr As NativeTextRenderer)
            Dim tHeight As Single = ScreenHeight()
            If Not IsTextDrawable OrElse tHeight < 1 Then Exit Sub
            Using tFont As New Font(FontName, tHeight, FontStyle.Regular, GraphicsUnit.Pixel)
                ntr.DrawString(pText, tFont, Document.BrushManager.GetPenForElement(Me).Color, ToScreen(Me), -ScreenRotation())
            End Using
        End Sub

        ''' <summary>From the point up to the letter height and along the text, roughly.</summary>
        Public Overrides Function GetBounds() As RectangleF
            Return New RectangleF(CSng(X), CSng(Y), CSng(pCadHeight * 0.6 * If(pText, "").Length), CSng(pCadHeight))
        End Function

        ''' <summary>Hit within pKlickDist screen units of the text's point.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim tP As TORTERIOPoint = Document.TransformPointCAD(Point)
            Return tP IsNot Nothing AndAlso Math.Math.GetDist2d(Me, tP) <= KlickDistCAD()
        End Function

    End Class

End Namespace
