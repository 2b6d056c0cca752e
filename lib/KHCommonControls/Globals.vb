''' <summary>
''' What the library's callers share: the diagnostic-log switch and the errors that the library
''' catches, handed on to whoever listens.
''' </summary>
Public Class Globals

    ''' <summary>While True, callers write their extra diagnostic lines.</summary>
    Public Shared DebugLogging As Boolean

    Public Shared Event LogHandledError(ByVal ex As Exception)

    Public Shared Sub RaiseLogHandledError(ByVal ex As Exception)
        RaiseEvent LogHandledError(ex)
    End Sub

End Class
