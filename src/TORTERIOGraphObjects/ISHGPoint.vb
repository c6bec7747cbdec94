Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A vertex of a polyline.
    ''' </summary>
    <Serializable()>
    Public Class ISHGPoint
        Inherits TORTERIOPoint

        Public Sub New(ByVal p As TORTERIOPoint)
            MyBase.New(p.X, p.Y, p.Z, p.Rotation)
        End Sub

    End Class

End Namespace
