' Stand-in for the host application's core services: settings, user and machine, error log.
Imports System.Configuration
Imports System.ComponentModel

Namespace TORTERIO

    Public Class PropertyService

        ''' <summary>
        ''' The key's value from the running application's appSettings, converted to T. A missing
        ''' key, or a value that does not convert, gives defaultValue.
        ''' </summary>
        Public Shared Function [Get](Of T)(ByVal key As String, ByVal defaultValue As T) As T
            Dim tValue As String = ConfigurationManager.AppSettings(key)
            If tValue Is Nothing Then Return defaultValue
            Try
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(tValue), T)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

    End Class

    Public Class LogHandler

        Public Shared Sub LogError(ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            Trace.TraceError("{0}: {1} {2}", source, message, ex)
        End Sub

        ''' <summary>
        ''' The host shows the error to the user; here it goes to the trace like LogError.
        ''' </summary>
        Public Shared Sub ShowError(ByVal source As Type, ByVal message As String, ByVal ex As Exception)
            LogError(source, message, ex)
        End Sub

    End Class

End Namespace

Namespace TORTERIO.Utilites

    Public Class Info

        Public Shared ReadOnly Property UserName() As String
            Get
                Return Environment.UserName
            End Get
        End Property

        Public Shared ReadOnly Property MachineName() As String
            Get
                Return Environment.MachineName
            End Get
        End Property

    End Class

End Namespace
