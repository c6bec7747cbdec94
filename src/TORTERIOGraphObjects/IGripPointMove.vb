Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' Objects whose grips change their geometry. The grip calls it while it follows the cursor.
    ''' </summary>
    Public Interface IGripPointMove
        Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint)
    End Interface

End Namespace
