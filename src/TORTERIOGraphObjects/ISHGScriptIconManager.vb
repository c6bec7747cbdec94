Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' The script icon handlers by script name. The host registers its handlers; a name without
    ''' one gets the plain ISHGScriptIconHandlerBase.
    ''' </summary>
    Public Class ISHGScriptIconManager

        Private Shared pHandlers As New Dictionary(Of String, ISHGScriptIconHandlerBase)
        Private Shared ReadOnly pPlainHandler As New ISHGScriptIconHandlerBase

        Public Shared Sub RegisterHandler(ByVal scriptName As String, ByVal handler As ISHGScriptIconHandlerBase)
            pHandlers(scriptName) = handler
        End Sub

        Public Shared Function GetHandler(ByVal scriptName As String) As ISHGScriptIconHandlerBase
            Dim tHandler As ISHGScriptIconHandlerBase = Nothing
            If scriptName IsNot Nothing AndAlso pHandlers.TryGetValue(scriptName, tHandler) Then Return tHandler
            Return pPlainHandler
        End Function

    End Class

End Namespace
