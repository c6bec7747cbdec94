Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Namespace TORTERIODocuments

    ''' <summary>
    ''' Orders graph objects by the DrawOrder of their layers, lowest first. An object without a
    ''' layer counts as DrawOrder 0.
    ''' </summary>
    Public Class DrawOrderGBaseComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return DrawOrder(x).CompareTo(DrawOrder(y))
        End Function

        Private Shared Function DrawOrder(ByVal obj As Object) As Integer
            Dim tLayer = CType(obj, ISHGBase).Layer
            Return If(tLayer Is Nothing, 0, tLayer.DrawOrder)
        End Function

    End Class

    ''' <summary>The same comparer under its old name.</summary>
    Public Class cDrawOrderComp
        Inherits DrawOrderGBaseComparer
    End Class

End Namespace
