Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' The script icon handlers by script name. The host registers its handlers; a name without
    ''' one gets the plain ISHGScriptIconHandlerBase.
    ''' </summary>
    Public Class ISHGScriptIconManager

        Private Shared pHandlers As New Dictionary(Of String, ISHGScriptIconHandlerBase)
        Private Shared ReadOnly pPlainHandler As New ISHGScriptIconHandlerBase

        ''' <summary>Registers handler for scriptName; Nothing removes the registration.</summary>
        Public Shared Sub RegisterHandler(ByVal scriptName As String, ByVal handler As ISHGScriptIconHandlerBase)
            If handler Is Nothing Then
                pHandlers.Remove(scriptName)
            Else
                pHandlers(scriptName) = handler
            End If
        End Sub

        Public Shared Function GetHandler(ByVal scriptName As String) As ISHGScriptIconHandlerBase
            Dim tHandler As ISHGScriptIconHandlerBase = Nothing
            If scriptName IsNot Nothing AndAlso pHandlers.TryGetValue(scriptName, tHandler) Then Return tHandler
            Return pPlainHandler
        End Function

    End Class

End Namespace
