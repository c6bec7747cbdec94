Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A picture drawn centred on its point in its own pixel size: an Icon, an Image, or the
    ''' image file named by ImageName. Without a picture a frame of DefaultSize is drawn.
    ''' Rotation is in radians here: AddIcon gives the icon the negative of the document's
    ''' rotation, so it stays upright on screen.
    ''' </summary>
    <Serializable()>
    Public Class ISHGIcon
        Inherits ISHGBase

        Private Const DefaultSize As Single = 16

        Private pIcon As Icon
        Private pImage As Image
        Private pImageName As String
        ''' <summary>The picture of the icon or file, made on first use.</summary>
        <NonSerialized()> Private pDrawImage As Image

        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "ICON")
        End Sub

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Icon As Icon)
            Me.New(Name)
            SetPoint(Point)
            pIcon = Icon
        End Sub

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Image As Image)
            Me.New(Name)
            SetPoint(Point)
            pImage = Image
        End Sub

        ''' <summary>Path of an image file, used when there is no Icon or Image.</summary>
        Public Property ImageName() As String
            Get
                Return pImageName
            End Get
            Set(ByVal value As String)
                pImageName = value
                pDrawImage = Nothing
            End Set
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Icon
            End Get
        End Property

        Private Function Picture() As Image
            If pImage IsNot Nothing Then Return pImage
            If pDrawImage Is Nothing Then
                If pIcon IsNot Nothing Then
                    pDrawImage = pIcon.ToBitmap()
                ElseIf Not String.IsNullOrEmpty(pImageName) AndAlso IO.File.Exists(pImageName) Then
                    pDrawImage = Image.FromFile(pImageName)
                End If
            End If
            Return pDrawImage
        End Function

        ''' <summary>The picture's place on screen, unturned.</summary>
        Private Function ScreenBounds() As RectangleF
            Dim tCenter As PointF = ToScreen(Me)
            Dim tPicture As Image = Picture()
            Dim tSize As SizeF = If(tPicture Is Nothing, New SizeF(DefaultSize, DefaultSize), CType(tPicture.Size, SizeF))
            Return New RectangleF(tCenter.X - tSize.Width / 2, tCenter.Y - tSize.Height / 2, tSize.Width, tSize.Height)
        End Function

        Public Overrides Sub Draw(ByVal g As Graphics)
            Dim tBounds As RectangleF = ScreenBounds()
            Dim tState As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(tBounds.X + tBounds.Width / 2, tBounds.Y + tBounds.Height / 2)
            g.RotateTransform(-CSng(Math.Math.RadToDegree(Rotation)))
            Dim tPicture As Image = Picture()
            If tPicture Is Nothing Then
                g.DrawRectangle(Document.BrushManager.GetPenForElement(Me), -tBounds.Width / 2, -tBounds.Height / 2, tBounds.Width, tBounds.Height)
            Else
                g.DrawImage(tPicture, -tBounds.Width / 2, -tBounds.Height / 2, tBounds.Width, tBounds.Height)
            End If
            g.Restore(tState)
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Return ToCADBounds(ScreenBounds())
        End Function

        ''' <summary>Hit on the picture's place on screen.</summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Return ScreenBounds().Contains(Point.ToPointF)
        End Function

    End Class

End Namespace
