Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A text that is either scaled with the drawing (CadHeight in CAD units) or kept at a fixed
    ''' size on screen (CadHeight in screen units).
    ''' </summary>
    <Serializable()>
    Public Class ISHGText
        Inherits ISHGSingleText

        Private pScaled As Boolean

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String)
            MyBase.New(Name, "TEXT", Point, Text)
        End Sub

        Public Property Scaled() As Boolean
            Get
                Return pScaled
            End Get
            Set(ByVal value As Boolean)
                pScaled = value
            End Set
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Text
            End Get
        End Property

        Protected Overrides Function ScreenHeight() As Single
            Return If(pScaled, MyBase.ScreenHeight(), CSng(CadHeight))
        End Function

    End Class

End Namespace
