Imports System.IO
Imports IntraSell_DLL
Imports IntraSell_MQTT
Imports IntraSell_Net_Base
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the form as the program does, against the MariaDB and the broker that setup.sh starts.</summary>
Public MustInherit Class ProgramTest
    Implements IDisposable
    ''' <summary>
    ''' Works on the same IntraSell.settings file as the program, so values persist between tests;
    ''' the assembly runs tests one at a time.
    ''' </summary>
    Protected ReadOnly Settings As New ClassSettings
    ''' <summary>
    ''' Filled from the MQTT network thread, which is why Listen locks it.
    ''' </summary>
    Protected ReadOnly Received As New List(Of String)
    Protected form As IntraSell_API.IntraSell_API
    Protected listener As ucMqttSubscriber

    Protected Sub StartForm(Optional mandant As String = Nothing)
        If mandant IsNot Nothing Then Settings.Write("API_mandant", mandant)
        ' Clears the process-wide context that an earlier test may have left before the form
        ' starts.
        ModuleGlobal.intrasell.Context = Nothing
        form = New IntraSell_API.IntraSell_API
        form.Show()
        ' Pumps messages for half a second so the form's startup work and queued messages can run.
        Pump(500)
    End Sub

    Protected Sub Listen(topic As String)
        listener = New ucMqttSubscriber
        AddHandler listener.NewCommandDetected, Sub(cmd, payload)
                                                    ' The handler runs on libmosquitto's thread, hence
                                                    ' the lock; only payloads are kept, in arrival
                                                    ' order.
                                                    SyncLock Received : Received.Add(payload) : End SyncLock
                                                End Sub
        listener.Konfiguriere("IntraSell_Test", "", topic)
        Pump(500)
    End Sub

    Protected ReadOnly Property ConnectionString As String
        Get
            Return Settings.Read("intrasell_daten_2_ConnectionString")
        End Get
    End Property

    Protected Function Sql(query As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(query, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue($"@p{i}", values(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Polls every 50 ms while pumping messages, for at most ten seconds; the final check lets a
    ''' condition met right at the deadline still pass.
    ''' </summary>
    Protected Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline = Now.AddSeconds(10)
        Do Until condition() OrElse Now > deadline
            Pump(50)
        Loop
        Return condition()
    End Function

    Protected Shared Sub Pump(milliseconds As Integer)
        Dim deadline = Now.AddMilliseconds(milliseconds)
        Do While Now < deadline
            ' The test thread is also the window's thread, so the form only processes queued
            ' messages during these calls.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>The line shows in the form's log box and stands in the log file.</summary>
    Protected Sub AssertLogged(text As String)
        Assert.True(WaitFor(Function() form.TextBoxMessages.Text.Contains(text)))
        ' The file is read from the base directory, where ModuleLog.Init places the log.
        Assert.Contains(text, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IntraSell_API.log")))
    End Sub

    Protected Sub CloseForm()
        ' Unhooks the form from the shared LogEvent before disposal, so later log lines do not
        ' reach a disposed form.
        RemoveHandler ModuleLog.LogEvent, AddressOf form.ShowInBox
        form.Dispose()
        form = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then CloseForm()
        listener?.Dispose()
    End Sub
End Class

Public Class FormTests
    Inherits ProgramTest

    <Fact>
    Public Sub Start_WritesLogFileAndShowsItsLines()
        StartForm("t_start")
        AssertLogged("abonniert t_start/api/+")
    End Sub

    <Fact>
    Public Sub Mandant_IsSavedAndSubscribedOnNextStart()
        StartForm("")
        form.TextBoxMandant.Text = "t_mandant"
        ' Triggers validation of the textbox; the test relies on this to save the new mandant
        ' before closing.
        form.ValidateChildren()
        CloseForm()
        ' No argument this time, so the mandant must come from what the form saved.
        StartForm()
        Assert.Equal("t_mandant", form.TextBoxMandant.Text)
        Assert.Equal("t_mandant", form.UcMqttSubscriberAPI.Mandant)
    End Sub

    <Fact>
    Public Sub AutoStart_IsSavedInSettingsAndDatabase()
        Settings.Write("API_auto_start", "False")
        StartForm("t_auto")
        ' Calls the protected OnClick through reflection, so the checkbox toggles and its Click
        ' handlers run as they would on a user click.
        GetType(CheckBox).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.chkAPIAutomStarten, {EventArgs.Empty})
        ' The checkbox started as False from the settings, so one click is expected to store
        ' "True" under this name.
        Assert.Equal("True", Sql("SELECT Wert FROM Variable WHERE Name = @p0", "IntraSell API_autostart"))
        CloseForm()
        StartForm()
        Assert.True(form.chkAPIAutomStarten.Checked)
    End Sub

    <Fact>
    Public Sub UnknownCommand_IsLoggedInBoxAndFile()
        StartForm("t_unknown")
        form.ListeRechnungenToolStripMenuItem.PerformClick()
        AssertLogged("Unbekannter Befehlstyp: rechnungen")
    End Sub

    <Fact>
    Public Sub TestsMenu_PublishesRequests()
        ' Listening starts before the form, so none of the three published requests is missed.
        Listen("t_menu/api/+")
        StartForm("t_menu")
        form.ListeRechnungenToolStripMenuItem.PerformClick()
        form.GetDokumentToolStripMenuItem.PerformClick()
        form.TagesberichtToolStripMenuItem.PerformClick()
        Assert.True(WaitFor(Function() Received.Count = 3))
        Assert.Equal("testkunde@shop.example", CStr(JObject.Parse(Received(0))("KundenEmail")))
        Assert.EndsWith("Muster.pdf", JObject.Parse(Received(1))("DokumentName").ToString)
        ' The indexes assume that replies arrive in click order.
        Assert.Equal("ReportVorgangStatistik.rdlc", CStr(JObject.Parse(Received(2))("ReportName")))
    End Sub

    <Fact>
    Public Sub BrokerDown_ErrorIsLoggedAndWindowOpens()
        ' Port 1 has no broker, so the connect fails; the Finally block restores the port even if
        ' StartForm throws.
        Settings.Write("MQTT_port", "1")
        Try
            StartForm("t_down")
        Finally
            Settings.Write("MQTT_port", "1883")
        End Try
        ' The window still opens and shows the text of the exception thrown by Konfiguriere.
        Assert.Contains("MQTT-Verbindung zu localhost:1 fehlgeschlagen", form.TextBoxMessages.Text)
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub Rechnungsanfrage_RepliesWithVorgangAndAddresses()
        Dim issuer = Sql("INSERT INTO Adress (Webpdf) VALUES ('issuer.pdf') RETURNING IDAdress")
        Dim receiver = Sql("INSERT INTO Adress (Webpdf) VALUES ('receiver.pdf') RETURNING IDAdress")
        ' The next free number; for example, 7 when the highest stored Nummer is 6, or 1 on an
        ' empty table.
        Dim nummer = CInt(Sql("SELECT COALESCE(MAX(Nummer), 0) + 1 FROM Vorgang"))
        Sql("INSERT INTO Vorgang (Typ, Nummer, IDIssuer, IDReceiver) VALUES ('RE', @p0, @p1, @p2)", nummer, issuer, receiver)
        Listen("rechnungzurückgabe")
        StartForm("t_query")
        ' Published on the form's command topic with the command rechnungsanfrage; the reply is
        ' expected on rechnungzurückgabe.
        listener.SendMessage("t_query/api/rechnungsanfrage", $"{{""Typ"":""RE"",""Nummer"":{nummer}}}")
        Assert.True(WaitFor(Function() Received.Count = 1))
        Dim reply = JObject.Parse(Received(0))
        Assert.Equal(nummer, CInt(reply("Nummer")))
        Assert.Equal("issuer.pdf", CStr(reply("Issuer")("Webpdf")))
        Assert.Equal("receiver.pdf", CStr(reply("Receiver")("Webpdf")))
    End Sub
End Class

Public Class DispatcherTests
    Inherits ProgramTest
    ''' <summary>
    ''' Used without a form; each command is run by calling NewCommandDetected directly.
    ''' </summary>
    Private ReadOnly dispatcher As New IntraSell_API.Dispatcher

    Public Sub New()
        ModuleGlobal.intrasell.Init(ConnectionString)
    End Sub

    <Fact>
    Public Sub Rechnungannahme_LinksExistingAndInsertsNewAddress()
        Dim existing = Sql("INSERT INTO Adress (Webpdf) VALUES ('alt.pdf') RETURNING IDAdress")
        Dim vorgang = Sql("INSERT INTO Vorgang (Typ, Nummer) VALUES ('RE', 1) RETURNING IDVorgang")
        ' A unique name, so the later lookup finds only the address this command inserts.
        Dim webpdf = $"neu-{Guid.NewGuid}.pdf"
        ' The issuer carries only an existing IDAdress and the receiver only a new Webpdf; the
        ' test expects the first to be linked and the second to be inserted.
        dispatcher.NewCommandDetected("rechnungannahme", $"{{""IDVorgang"":{vorgang},""Issuer"":{{""IDAdress"":{existing}}},""Receiver"":{{""Webpdf"":""{webpdf}""}}}}")
        Assert.Equal(CInt(existing), CInt(Sql("SELECT IDIssuer FROM Vorgang WHERE IDVorgang = @p0", vorgang)))
        Assert.Equal(CInt(Sql("SELECT IDAdress FROM Adress WHERE Webpdf = @p0", webpdf)), CInt(Sql("SELECT IDReceiver FROM Vorgang WHERE IDVorgang = @p0", vorgang)))
    End Sub

    <Fact>
    Public Sub Rechnungannahme_NewVorgang_IsStoredWithItsAddress()
        Dim existing = Sql("INSERT INTO Adress (Webpdf) VALUES ('alt.pdf') RETURNING IDAdress")
        Dim nummer = CInt(Sql("SELECT COALESCE(MAX(Nummer), 0) + 1 FROM Vorgang"))
        ' IDVorgang -1 is sent for a Vorgang that the test expects to be inserted with this Typ
        ' and Nummer.
        dispatcher.NewCommandDetected("rechnungannahme", $"{{""IDVorgang"":-1,""Typ"":""RE"",""Nummer"":{nummer},""Issuer"":{{""IDAdress"":{existing}}}}}")
        Assert.Equal(CInt(existing), CInt(Sql("SELECT IDIssuer FROM Vorgang WHERE Typ = 'RE' AND Nummer = @p0", nummer)))
    End Sub

    <Fact>
    Public Sub Rechnung_SendsTheRequestedAddressesDocumentOrNothing()
        Dim pdf = Path.GetTempFileName()
        File.WriteAllBytes(pdf, {37, 80, 68, 70, 0, 255, 128})
        Sql("INSERT INTO Adress (Webpdf) VALUES ('')")
        Dim requested = Sql("INSERT INTO Adress (Webpdf) VALUES (@p0) RETURNING IDAdress", pdf)
        Dim request = $"{{""IDAdress"":{requested}}}"
        Listen("rechnungzurückgabe-2")
        ' Replies go out through the test's listener, which is subscribed to the reply topic.
        dispatcher.mqtt = listener
        dispatcher.NewCommandDetected("rechnung", request)
        Assert.True(WaitFor(Function() Received.Count = 1))
        Assert.Equal(pdf, CStr(JObject.Parse(Received(0))("DokumentName")))
        Assert.Equal(File.ReadAllBytes(pdf), Convert.FromBase64String(JObject.Parse(Received(0))("DokumentBase64").ToString))

        File.Delete(pdf)
        ' A new context, so the address is loaded again rather than taken from the old context's
        ' tracked entities.
        ModuleGlobal.intrasell.Init(ConnectionString)
        dispatcher.NewCommandDetected("rechnung", request)
        Pump(1000)
        ' With the file deleted, no second reply arrives within the pumped second.
        Assert.Equal(1, Received.Count)
    End Sub
End Class
