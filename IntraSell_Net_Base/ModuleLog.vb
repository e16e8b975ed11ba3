Imports System.IO

Public Module ModuleLog
    Public Event LogEvent(msg As String)

    Private logFile As String
    Private ReadOnly lock As New Object

    Public Sub Init(fileName As String)
        logFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
        Log($"Log gestartet: {logFile}")
    End Sub

    ''' <summary>Hängt eine Zeile an die Logdatei an und meldet sie über LogEvent.</summary>
    Public Sub Log(msg As String)
        SyncLock lock
            If logFile IsNot Nothing Then File.AppendAllText(logFile, $"{Now:yyyy-MM-dd HH:mm:ss} {msg}{Environment.NewLine}")
        End SyncLock
        Try
            RaiseEvent LogEvent(msg)
        Catch ex As Exception
            ' A window that is closing can no longer show the line; the file has it.
        End Try
    End Sub
End Module
