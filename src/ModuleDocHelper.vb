Imports IntraSell_Net_Base

Imports System.IO

Public Module ModuleDocHelper
    ''' <summary>Liest eine Datei als Base64; Nothing, wenn sie in attempts Versuchen nicht lesbar ist.</summary>
    Public Function ReadDocument(fileName As String, attempts As Integer) As GetDokumentResponse
        For attempt = 1 To attempts
            Try
                Return New GetDokumentResponse With {.DokumentName = fileName, .DokumentBase64 = Convert.ToBase64String(File.ReadAllBytes(fileName))}
            Catch ex As Exception When attempt < attempts
                Threading.Thread.Sleep(250)
            Catch ex As Exception
                HandleAppError(ex, $"ReadDocument {fileName}")
            End Try
        Next
        Return Nothing
    End Function
End Module
