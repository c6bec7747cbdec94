Namespace TORTERIOIfc

    ''' <summary>
    ''' The host's IFC viewer. The host implements it and hands it to the document and to each
    ''' element.
    ''' </summary>
    Public Interface IIfcViewer
        Function IsHidden(ByVal element As TORTERIOIfcElement) As Boolean
        Function GetCadPosition(ByVal element As TORTERIOIfcElement) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
    End Interface

End Namespace
