Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' Objects that offer snap points. Point is the cursor in CAD units; the object adds its
    ''' ISHGSnapPoints to Document.SnapPoints.
    ''' </summary>
    Public Interface ISnapPointPopulate
        Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint)
    End Interface

End Namespace
