Imports System.IO

''' <summary>Einstellungen als Zeilen key=value in IntraSell.settings neben dem Programm.</summary>
Public Class ClassSettings
    Private ReadOnly fileName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IntraSell.settings")

    Private Function ReadAll() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        If File.Exists(fileName) Then
            For Each line In File.ReadAllLines(fileName)
                Dim i = line.IndexOf("="c)
                ' Lines with no '=' or that start with '=' are skipped. A key that appears again
                ' later wins, and a value may contain further '=' signs, because only the first
                ' one splits the line.
                If i > 0 Then values(line.Substring(0, i).Trim) = line.Substring(i + 1).Trim
            Next
        End If
        Return values
    End Function

    Public Function Read(key As String) As String
        Dim value As String = ""
        ' When the file or key is missing, TryGetValue overwrites the initial empty string with
        ' Nothing, so the caller gets Nothing.
        ReadAll().TryGetValue(key, value)
        Return value
    End Function

    Public Function ReadBoolean(key As String) As Boolean
        Dim value As Boolean
        ' A missing or unparsable value gives False.
        Boolean.TryParse(Read(key), value)
        Return value
    End Function

    Public Sub Write(key As String, value As String)
        Dim values = ReadAll()
        values(key) = value
        ' Rewrites the whole file from the parsed dictionary, so lines without '=' are lost.
        File.WriteAllLines(fileName, values.Select(Function(kv) $"{kv.Key}={kv.Value}"))
    End Sub
End Class
