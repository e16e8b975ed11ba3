Imports IntraSell_EF

Imports Newtonsoft.Json
Imports IntraSell_MQTT
Imports IntraSell_DLL
Imports IntraSell_Net_Base

Imports System.Data.Entity

''' <summary>
''' Routes each command arriving from the MQTT subscriber by its type string to a handler that reads
''' or writes the database through intrasell.Context and, for read requests, publishes a JSON reply
''' through the same subscriber.
''' </summary>
Public Class Dispatcher
    ''' <summary>
    ''' Used both as the source of the tenant and as the channel for replies, so it must be assigned
    ''' before commands are dispatched.
    ''' </summary>
    Public mqtt As ucMqttSubscriber

    ''' <summary>
    ''' Every exception raised here, including the one for an unknown cmdtyp, is caught and passed
    ''' to HandleAppError, so the caller never receives a failure.
    ''' </summary>
    Public Sub NewCommandDetected(cmdtyp As String, payload As String)
        Dim dokument As GetDokumentResponse

        Try

            ' Only a non-empty tenant from the subscriber overwrites the global one; otherwise the
            ' previously set ModuleGlobal.mandant stays in effect.
            If Not String.IsNullOrEmpty(mqtt?.Mandant) Then

                ModuleGlobal.mandant = mqtt?.Mandant

            End If

            Select Case cmdtyp
                Case "rechnung"
                    ' Only IDAdress of the deserialized address is used, as the key for the
                    ' database lookup.
                    Dim anfrage As Adress = JsonConvert.DeserializeObject(Of Adress)(payload)
                    Dim adresse As Adress = (From x As Adress In ModuleGlobal.intrasell.Context.Adress.Distinct Where x.IDAdress = anfrage.IDAdress).FirstOrDefault()

                    ' The matched address's Webpdf value names the document that ModuleDocHelper
                    ' reads.
                    dokument = ModuleDocHelper.ReadDocument(adresse.Webpdf, 4)

                    If Not dokument Is Nothing Then
                        ' A reply is published only when a document was returned.
                        mqtt.SendMessage("rechnungzurückgabe-2", dokument.ToJson)
                    End If

                ' This type is matched so it is not reported as unknown, but no action is taken
                ' for it.
                Case "auftragsannahme"

                Case "rechnungannahme"
                    Dim rechnung As Vorgang = JsonConvert.DeserializeObject(Of Vorgang)(payload)
                    ' An existing Vorgang with the same IDVorgang is updated; if none exists, a
                    ' new one is added carrying only Typ and Nummer from the request.
                    Dim rechnungDb As Vorgang = intrasell.Context.Vorgang.Where(Function(x) x.IDVorgang = rechnung.IDVorgang).FirstOrDefault
                    If rechnungDb Is Nothing Then rechnungDb = intrasell.Context.Vorgang.Add(New Vorgang With {.Typ = rechnung.Typ, .Nummer = rechnung.Nummer})
                    Dim Issuer As Adress


                    If Not rechnung.Issuer Is Nothing Then
                        Issuer = rechnung.Issuer

                        ' An issuer already stored under the same IDAdress is reused; otherwise
                        ' the incoming address is marked Added and saved at once, before its
                        ' IDAdress is copied into IDIssuer.
                        Dim IssuerDB As Adress = intrasell.Context.Adress.Where(Function(x) x.IDAdress = Issuer.IDAdress).FirstOrDefault

                        If IssuerDB Is Nothing Then
                            intrasell.Context.Entry(Issuer).State = EntityState.Added
                            intrasell.Context.SaveChanges()
                            rechnungDb.Issuer = Issuer
                            rechnungDb.IDIssuer = Issuer.IDAdress
                        Else
                            rechnungDb.Issuer = IssuerDB
                            rechnungDb.IDIssuer = IssuerDB.IDAdress
                        End If

                    End If


                    Dim Receiver As Adress

                    ' The receiver is resolved exactly like the issuer, setting Receiver and
                    ' IDReceiver.
                    If Not rechnung.Receiver Is Nothing Then
                        Receiver = rechnung.Receiver

                        Dim ReceiverDB As Adress = intrasell.Context.Adress.Where(Function(x) x.IDAdress = Receiver.IDAdress).FirstOrDefault

                        If ReceiverDB Is Nothing Then
                            intrasell.Context.Entry(Receiver).State = EntityState.Added
                            intrasell.Context.SaveChanges()
                            rechnungDb.Receiver = Receiver
                            rechnungDb.IDReceiver = Receiver.IDAdress
                        Else
                            rechnungDb.Receiver = ReceiverDB
                            rechnungDb.IDReceiver = ReceiverDB.IDAdress
                        End If

                    End If


                    ' Persists the added or updated Vorgang together with the issuer and receiver
                    ' links set above.
                    intrasell.Context.SaveChanges()
                Case "rechnungsanfrage"
                    Dim rechnungAnfrage As GetVorgangRequest = JsonConvert.DeserializeObject(Of GetVorgangRequest)(payload)
                    ' Only records of type "RE" are searched, so the Typ in the request is not
                    ' used; the number alone selects the record.
                    Dim Vorgang = intrasell.Context.Vorgang.Where(Function(x) (x.Typ = "RE") AndAlso x.Nummer = rechnungAnfrage.Nummer).FirstOrDefault

                    payload = Vorgang.ToJson

                    mqtt.SendMessage("rechnungzurückgabe", payload)
                Case Else
                    ' Raised for any unlisted command and reported by the Catch below.
                    Throw New ArgumentOutOfRangeException(NameOf(cmdtyp), cmdtyp, $"Unbekannter Befehlstyp: {cmdtyp}")
            End Select

        Catch ex As Exception
            ModuleMessages.HandleAppError(ex, $"dispatch command {cmdtyp}")

        End Try

    End Sub

End Class
