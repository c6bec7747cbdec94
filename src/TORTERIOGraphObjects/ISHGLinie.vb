Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A straight line: a polyline of its start and end point.
    ''' </summary>
    <Serializable()>
    Public Class ISHGLinie
        Inherits ISHGPolyLine

        Public Sub New(ByVal Name As String, ByVal StartPoint As TORTERIOPoint, ByVal EndPoint As TORTERIOPoint)
            MyBase.New(Name, "LINE")
            Points = New TORTERIOPoint() {StartPoint, EndPoint}
        End Sub

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Line
            End Get
        End Property

    End Class

End Namespace
