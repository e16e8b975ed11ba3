''' <summary>
''' Logs an exception's message, prefixed with where it happened if given.
''' </summary>
Public Module ModuleMessages
    Public Sub HandleAppError(ex As Exception, Optional where As String = Nothing)
        ModuleLog.Log(If(where Is Nothing, $"Fehler: {ex.Message}", $"Fehler in {where}: {ex.Message}"))
    End Sub
End Module
