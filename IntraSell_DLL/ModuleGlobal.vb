Imports System.Runtime.CompilerServices
Imports IntraSell_EF

Public Module ModuleGlobal
    ''' <summary>
    ''' One instance shared by the whole process; its Context stays Nothing until Init is called.
    ''' </summary>
    Public intrasell As New ClassIntraSell
    Public mandant As String

    ''' <summary>Speichert eine Programmvariable in der Tabelle Variable.</summary>
    Public Sub SetVarValueBool(name As String, value As Boolean)
        ' Upsert: a new Name inserts a row, and an existing Name only has its Wert replaced; the
        ' Boolean is stored as "True" or "False".
        intrasell.Context.Database.ExecuteSqlCommand(
            "INSERT INTO Variable (Name, Wert) VALUES (@p0, @p1) ON DUPLICATE KEY UPDATE Wert = @p1", name, CStr(value))
    End Sub

    <Extension>
    Public Function ToJson(Of T)(value As T) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(value)
    End Function
End Module

Public Class ClassIntraSell
    Public Property Context As IntraSellContext

    Public Sub Init(connectionString As String)
        Context = New IntraSellContext(connectionString)
    End Sub
End Class
