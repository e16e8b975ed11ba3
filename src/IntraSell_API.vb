Imports IntraSell_DLL
Imports IntraSell_Net_Base

''' <summary>
''' Form that hosts the API service: on load it starts logging, opens the database, reads tenant and
''' autostart settings and, for a configured tenant, subscribes to the tenant's API topics with
''' commands forwarded to Dispatcher; menu items publish sample JSON requests to the tenant's
''' topics.
''' </summary>
Public Class IntraSell_API

    Private settings As New ClassSettings
    Private dispatcher As New Dispatcher
    ''' <summary>
    ''' Order matters: the log is initialised and hooked to ShowInBox first so later errors appear
    ''' in the form, and the database is opened before any command can be dispatched.
    ''' </summary>
    Private Sub IntraSell_API_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ModuleLog.Init("IntraSell_API.log")

            AddHandler ModuleLog.LogEvent, AddressOf ShowInBox

            intrasell.Init(GetConnString())

            Dim mandant As String = settings.Read("API_mandant")

            chkAPIAutomStarten.Checked = settings.ReadBoolean("API_auto_start")

            TextBoxMandant.Text = settings.Read("API_mandant")

            If Not mandant = "" Then
                ' The "+" is the MQTT single-level wildcard, so with tenant "m1" topics such as
                ' "m1/api/rechnung" are received while deeper topics are not.
                UcMqttSubscriberAPI.Konfiguriere("IntraSell_API", mandant, $"{mandant}/api/+")

                ' With an empty tenant no handler is attached and incoming commands are never
                ' dispatched.
                AddHandler UcMqttSubscriberAPI.NewCommandDetected, AddressOf dispatcher.NewCommandDetected

            End If

            ' Assigned even without a tenant, so menu actions and the dispatcher share the same
            ' subscriber instance.
            dispatcher.mqtt = UcMqttSubscriberAPI

        Catch ex As Exception
            HandleAppError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Reopens the database connection, then stores the checkbox state both in the settings file,
    ''' where CStr yields "True" or "False", and through SetVarValueBool.
    ''' </summary>
    Private Sub chkAPIAutomStarten_Click(sender As Object, e As EventArgs) Handles chkAPIAutomStarten.Click
        Try
            intrasell.Init(GetConnString())

            settings.Write("API_auto_start", CStr(chkAPIAutomStarten.Checked))
            SetVarValueBool("IntraSell API_autostart", chkAPIAutomStarten.Checked)

        Catch ex As Exception
            HandleAppError(ex)
        End Try
    End Sub

    Public Function GetConnString() As String
        Return settings.Read("intrasell_daten_2_ConnectionString")
    End Function

    ''' <summary>
    ''' Only the settings are written here; the subscription configured during load is left
    ''' unchanged.
    ''' </summary>
    Private Sub TextBoxMandant_Validated(sender As Object, e As EventArgs) Handles TextBoxMandant.Validated
        Try
            settings.Write("API_mandant", TextBoxMandant.Text)
            SetVarValueBool("IntraSell API_autostart", chkAPIAutomStarten.Checked)

        Catch ex As Exception
            HandleAppError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invoke runs the update on the form's thread, so this can be called from any thread that
    ''' raises a log event.
    ''' </summary>
    Public Sub ShowInBox(msg As String)

        Me.Invoke(Sub()

                      ' Once the box holds more than 1000 characters it is cleared before
                      ' appending, e.g. 1200 existing characters are dropped and only the new line
                      ' remains.
                      If TextBoxMessages.Text.Length > 1000 Then

                          TextBoxMessages.Text = ""

                      End If

                      If Not msg Is Nothing Then

                          ' Each message is cut to its first 2000 characters; a Nothing message is
                          ' shown as "NULL".
                          TextBoxMessages.Text &= Strings.Left(msg, 2000) & vbCrLf
                      Else
                          TextBoxMessages.Text &= "NULL" & vbCrLf
                      End If

                  End Sub)

    End Sub


    ''' <summary>
    ''' Builds a fixed sample request, serializes it as indented JSON and publishes it to
    ''' "{tenant}/api/rechnungen"; the other menu handlers follow the same pattern with their own
    ''' topic.
    ''' </summary>
    Private Sub ListeRechnungenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ListeRechnungenToolStripMenuItem.Click
        Try
            Dim mandant As String = settings.Read("API_mandant")
            Dim daten = New ListeRechnungenRequest With {
                .KundenEmail = "testkunde@shop.example"
            }

            Dim payload As String = Newtonsoft.Json.JsonConvert.SerializeObject(daten, Newtonsoft.Json.Formatting.Indented)

            UcMqttSubscriberAPI.SendMessage($"{mandant}/api/rechnungen", payload)
        Catch ex As Exception
            HandleAppError(ex)
            ShowInBox(ex.Message)
        End Try
    End Sub

    Private Sub GetDokumentToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GetDokumentToolStripMenuItem.Click
        Try
            Dim mandant As String = settings.Read("API_mandant")
            Dim daten = New GetDokumentRequest With {
                       .DokumentName = "p:\Business\Buchhaltung\Rechnungen\2025\Out\AR2025137 - Beispielkunde Muster.pdf"
                }

            Dim payload As String = Newtonsoft.Json.JsonConvert.SerializeObject(daten, Newtonsoft.Json.Formatting.Indented)

            UcMqttSubscriberAPI.SendMessage($"{mandant}/api/dokument", payload)
        Catch ex As Exception
            HandleAppError(ex)
            ShowInBox(ex.Message)
        End Try
    End Sub

    Private Sub TagesberichtToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TagesberichtToolStripMenuItem.Click
        Try
            Dim mandant As String = settings.Read("API_mandant")
            ' Requests the report for the span from midnight ten days ago up to the current
            ' moment.
            Dim daten = New ReportRequest With {
                       .ReportName = "ReportVorgangStatistik.rdlc",
                       .DatumVon = Today.AddDays(-10),
                       .DatumBis = Now()
                }

            Dim payload As String = Newtonsoft.Json.JsonConvert.SerializeObject(daten, Newtonsoft.Json.Formatting.Indented)

            UcMqttSubscriberAPI.SendMessage($"{mandant}/api/report", payload)
        Catch ex As Exception
            HandleAppError(ex)
            ShowInBox(ex.Message)
        End Try
    End Sub

    Private Sub HilfeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HilfeToolStripMenuItem.Click
        ' The type "Mono.Runtime" exists only under Mono, where the help file is opened through
        ' xdg-open; otherwise Process.Start opens it by file association.
        If Type.GetType("Mono.Runtime") Is Nothing Then System.Diagnostics.Process.Start("APIDocs.html") Else System.Diagnostics.Process.Start("xdg-open", "APIDocs.html")
    End Sub

    Private Sub GetRechnungToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GetRechnungToolStripMenuItem.Click

        Try

            ' Input "AU-10030" is split at the hyphen into Typ "AU" and Nummer 10030; input
            ' without a hyphen or with a non-numeric number throws and is reported by the Catch.
            Dim typNummer As String = InputBox("Typ-Nunummer eingeben", "Vorgang abrufen", "AU-10030")
            Dim mandant As String = settings.Read("API_mandant")
            Dim daten = New GetVorgangRequest With {
                       .Typ = typNummer.Split("-"c)(0),
                       .Nummer = Integer.Parse(typNummer.Split("-"c)(1))
                }
            Dim payload As String = Newtonsoft.Json.JsonConvert.SerializeObject(daten, Newtonsoft.Json.Formatting.Indented)

            UcMqttSubscriberAPI.SendMessage($"{mandant}/api/vorgang", payload)
        Catch ex As Exception
            HandleAppError(ex)
            ShowInBox(ex.Message)
        End Try

    End Sub

End Class

''' <summary>
''' Also read by the dispatcher for "rechnungsanfrage", where only Nummer is used.
''' </summary>
Public Class GetVorgangRequest
    Public Property Typ As String
    Public Property Nummer As Integer
End Class

Public Class ReportResponse
    Public Property DokumentName As String
    Public Property DokumentBase64 As String
End Class

''' <summary>
''' Carries a document's name and its content as a Base64 string; the dispatcher serializes it as
''' the reply to "rechnung".
''' </summary>
Public Class GetDokumentResponse
    Public Property DokumentName As String
    Public Property DokumentBase64 As String
End Class

Public Class ListeRechnungenRequest
    Public Property KundenEmail As String
End Class

Public Class GetDokumentRequest
    Public Property DokumentName As String
End Class

Public Class ReportRequest
    Public Property ReportName As String
    Public Property DatumVon As Date
    Public Property DatumBis As Date
End Class
