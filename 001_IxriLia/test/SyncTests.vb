Imports Newtonsoft.Json.Linq

' GmailSyncModule.Sincronizza between the agenda on the SQL Server stand-in and the
' calendar stand-in, and the rules they rest on.
Public Class SyncTests
    Sub New()
        Prepara()
    End Sub

    Shared Sub Sincronizza()
        Assert.True(GmailSyncModule.Sincronizza())
    End Sub

    ''' <summary>
    ''' Pairs of agenda Id and calendar event id, ordered by agenda Id.
    ''' </summary>
    Shared Function Link() As List(Of Object())
        Return Righe("SELECT IdScadenzaVelvirexLex, IdScadenzaGmail FROM GmailSyncTable ORDER BY IdScadenzaVelvirexLex")
    End Function

    <Fact> Sub ScadenzeConfigurateInviateAGoogle()
        ' A type 1 deadline tomorrow, and a private type 4 deadline of user CD in two days.
        Dim ud = Scadenza(1, 1, "Prima udienza"), imp = Scadenza(4, 2, "Segreto", "CD", 1)
        Scadenza(5, 1, "Tipo non configurato") : Scadenza(2, 60, "Fuori finestra")
        ' Type 5 is off (Cancellerie 0), day 60 lies past GiorniFuturo 30, and an executed
        ' deadline is expected to be skipped, so two events remain.
        Sql("UPDATE Scadenze SET Eseguita=1 WHERE Id=@p0", Scadenza(3, 1, "Eseguita"))
        Sincronizza()
        Dim e = Eventi()
        ' The private motive is expected to give the second event an empty summary, since
        ' AgendaVediPrivati is 0.
        Assert.Equal({"UD: Prima udienza ~~ Rossi/Bianchi GIUD: Verdi", ""}, e.Select(Function(x) CStr(x("summary"))))
        Assert.Equal("Tribunale di Roma SEDE: Aula 3", CStr(e(0)("location")))
        Assert.Contains("Pratica: P1  -  ( Rossi / Bianchi )", CStr(e(0)("description")))
        Assert.Equal(Today.AddDays(1).AddHours(10), CDate(e(0)("start")("dateTime")))
        Assert.Equal("popup", CStr(e(0)("reminders")("overrides")(0)("method")))
        Assert.Equal({ud, imp}, Link().Select(Function(l) CInt(l(0))))
        ' Events ordered by start and links ordered by agenda Id line up because ud is both
        ' earlier and lower.
        Assert.Equal(e.Select(Function(x) CStr(x("id"))), Link().Select(Function(l) CStr(l(1))))
    End Sub

    ' With sigle only the configured ones go; a user who may see private motives sees them.
    <Fact> Sub SigleEMotiviPrivati()
        ' Prepara does not reset Paragenerali or Abilitazioni, so the Finally restores both for
        ' later tests.
        Sql("UPDATE Paragenerali SET TestSigle='X'; UPDATE Abilitazioni SET AgendaVediPrivati=1")
        Try
            ' Both are tomorrow; lower-case ab is expected to match SigleDaSincronizzare AB, while
            ' CD is left out.
            Scadenza(4, 1, "Privato visibile", "ab", 1) : Scadenza(4, 1, "Altra sigla", "CD")
            Sincronizza()
        Finally
            Sql("UPDATE Paragenerali SET TestSigle=''; UPDATE Abilitazioni SET AgendaVediPrivati=0")
        End Try
        Dim e = Eventi().Single()
        Assert.Equal("Privato visibile", CStr(e("summary")))
        Assert.Contains("Avv: ab", CStr(e("description")))
    End Sub

    <Fact> Sub ModificheInAgendaAggiornanoGoogle()
        Dim id = Scadenza(4, 1, "Prima")
        Sincronizza()
        Sql("UPDATE Scadenze SET Motivo='Dopo', DataUltimaModifica=@p0", Now)
        ' Only the sync time goes back two minutes, so the agenda row stamped now is newer than
        ' the last run.
        Indietro(False)
        Sincronizza()
        Dim vecchio = CStr(Eventi().Single()("id"))
        Assert.Equal("Dopo", CStr(Eventi().Single()("summary")))
        ' An event deleted on Google comes back when the agenda is newer.
        Cal("DELETE", "/" & vecchio)
        Sql("UPDATE Scadenze SET DataUltimaModifica=@p0", Now)
        Indietro(False)
        Sincronizza()
        Dim nuovo = Eventi().Single()
        Assert.NotEqual(vecchio, CStr(nuovo("id")))
        ' The single link is expected to keep the agenda Id and point at the new event.
        Assert.Equal({id.ToString(), nuovo("id").ToString()}, Link().Single().Select(Function(v) v.ToString()))
    End Sub

    ''' <summary>
    ''' Edits the only event; Indietro first moves both the agenda and the sync times back, so the
    ''' PUT, stamped now by the server, is the newest change.
    ''' </summary>
    Shared Function Modifica(summary As String, inizio As Date, fine As Date) As JObject
        Dim e = Eventi().Single()
        e("summary") = summary : e("start")("dateTime") = inizio : e("end")("dateTime") = fine
        Indietro()
        Return Cal("PUT", "/" & CStr(e("id")), e)
    End Function

    <Fact> Sub ModificheSuGoogleAggiornanoAgenda()
        Dim id = Scadenza(4, 1, "Prima")
        Sincronizza()
        Modifica("Spostata", Today.AddDays(1).AddHours(15), Today.AddDays(1).AddHours(16.5))
        Sincronizza()
        Assert.Equal({"Spostata", "15:00", "16:30"}, Righe("SELECT Motivo, Ora, OraFinita FROM Scadenze").Single().
            Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("HH:mm"), v)))
    End Sub

    <Fact> Sub UdienzaSpostataAdAltroGiornoRinviata()
        Dim id = Scadenza(1, 1, "Prima")
        Sincronizza()
        ' The event moves from day 1 to day 3, with a new motive after the UD prefix.
        Dim e = Modifica("UD: Rinvio ~~ Rossi/Bianchi GIUD: Verdi", Today.AddDays(3).AddHours(9), Today.AddDays(3).AddHours(9))
        Sincronizza()
        Dim r = Righe("SELECT Id, Data, DataProvenienza, Motivo, Eseguita FROM Scadenze ORDER BY Id")
        ' The old row is expected to stay on day 1, executed, and the new row to carry day 3,
        ' origin day 1 and the motive Rinvio; the link moves to the new row.
        Assert.Equal(New Object() {id, Today.AddDays(1), DBNull.Value, "Prima", True}, r(0))
        Assert.Equal(New Object() {Today.AddDays(3), Today.AddDays(1), "Rinvio", False}, r(1).Skip(1))
        Assert.Equal({r(1)(0).ToString(), e("id").ToString()}, Link().Single().Select(Function(v) v.ToString()))
        ' Made all-day: the udienza is executed and the event, left on Google, comes in as a new row.
        e("start") = New JObject From {{"date", Today.AddDays(4).ToString("yyyy-MM-dd")}} : e("end") = New JObject From {{"date", Today.AddDays(5).ToString("yyyy-MM-dd")}}
        Indietro()
        Cal("PUT", "/" & CStr(e("id")), e)
        Sincronizza()
        r = Righe("SELECT Id, Tipo, Data, Ora, Eseguita FROM Scadenze ORDER BY Id")
        ' Each row is shown as type, days from today, start time and Eseguita: the moved udienza
        ' is executed, and a type 4 row on day 4 stands for the all-day event.
        Assert.Equal({"1 3 09:00 True", "4 4 00:00 False"}, r.Skip(1).Select(Function(v) $"{v(1)} {(CDate(v(2)) - Today).Days} {v(3):HH:mm} {v(4)}"))
        Assert.Equal({r(2)(0).ToString(), e("id").ToString()}, Link().Single().Select(Function(v) v.ToString()))
    End Sub

    <Fact> Sub NuoviEventiGoogleInAgenda()
        Evento("Telefonata", Today.AddDays(2).AddHours(9), Today.AddDays(2).AddHours(9.5))
        Cal("POST", , New JObject From {{"summary", "Ferie"}, {"start", New JObject From {{"date", Today.AddDays(3).ToString("yyyy-MM-dd")}}},
            {"end", New JObject From {{"date", Today.AddDays(4).ToString("yyyy-MM-dd")}}}})
        ' Timed from day 5 at 18:00 to day 7 at 08:00, so it crosses two midnights.
        Dim convegno = Evento("Convegno", Today.AddDays(5).AddHours(18), Today.AddDays(7).AddHours(8))
        Sincronizza()
        ' The multi-day event is expected to become one row per day, cut at 23:59 and 00:00, and
        ' the all-day one to run from 00:00 to 23:59.
        Assert.Equal({"Telefonata 2 09:00 09:30", "Ferie 3 00:00 23:59", "Convegno 5 18:00 23:59", "Convegno 6 00:00 23:59", "Convegno 7 00:00 08:00"},
            Righe("SELECT Motivo, Data, Ora, OraFinita, Tipo, CodPrat FROM Scadenze WHERE Tipo=4 AND CodPrat='P1' ORDER BY Data, Ora").
            Select(Function(v) $"{v(0)} {(CDate(v(1)) - Today).Days} {v(2):HH:mm} {v(3):HH:mm}"))
        ' The original event is expected to be cancelled, leaving Telefonata, Ferie and three
        ' one-day events, each linked.
        Assert.Equal("cancelled", CStr(Cal("GET", "/" & CStr(convegno("id")))("status")))
        Assert.Equal(5, Eventi().Count)
        Assert.Equal(Eventi().Select(Function(x) CStr(x("id"))).OrderBy(Function(x) x), Link().Select(Function(l) CStr(l(1))).OrderBy(Function(x) x))
    End Sub

    ' Per EliminateEseguite (off here) and UdienzeEliminateEseguite (on).
    <Fact> Sub EliminazioniSuGoogleDannoEseguita()
        Sql("UPDATE GmailSetup SET EliminateEseguite=0")
        Dim ud = Scadenza(1, 1, "Udienza"), imp = Scadenza(4, 1, "Impegno")
        Sincronizza()
        For Each e In Eventi() : Cal("DELETE", "/" & CStr(e("id"))) : Next
        ' With no modification time left on the agenda rows, the deletions on the calendar are the
        ' newer change.
        Sql("UPDATE Scadenze SET DataUltimaModifica=NULL")
        Sincronizza()
        ' Only the udienza is expected to become executed.
        Assert.Equal({True, False}, Righe("SELECT Eseguita FROM Scadenze ORDER BY Id").Select(Function(v) CBool(v(0))))
    End Sub

    <Fact> Sub EseguiteOEliminateCancellateDaGoogle()
        Dim a = Scadenza(4, 1, "Eseguita"), b = Scadenza(4, 2, "Eliminata")
        Sincronizza()
        Sql("UPDATE Scadenze SET Eseguita=1 WHERE Id=@p0; DELETE FROM Scadenze WHERE Id=@p1", a, b)
        ' Neither event is expected to be listed any more, and both links are expected to be
        ' dropped.
        Sincronizza()
        Assert.Empty(Eventi())
        Assert.Empty(Link())
    End Sub

    <Fact> Sub EventiRicorrentiComeSingoli()
        Dim inizio = Today.AddDays(1).AddHours(14)
        Cal("POST", , New JObject From {{"summary", "Corso"}, {"start", New JObject From {{"dateTime", inizio}}},
            {"end", New JObject From {{"dateTime", inizio.AddHours(1)}}}, {"recurrence", New JArray("RRULE:FREQ=DAILY;COUNT=3")}})
        Sincronizza()
        ' COUNT=3 is expected to give three rows at 14:00 on days 1, 2 and 3, each linked.
        Assert.Equal({inizio, inizio.AddDays(1), inizio.AddDays(2)},
            Righe("SELECT Data, Ora FROM Scadenze WHERE Motivo='Corso' ORDER BY Data").Select(Function(v) CDate(v(0)).Add(CDate(v(1)).TimeOfDay)))
        Assert.Equal(3, Link().Count)
    End Sub

    <Fact> Sub SyncTokenAggiornato()
        Sincronizza()
        ' The calendar server in stubs issues sync tokens that begin with s.
        Assert.StartsWith("s", CStr(Sql("SELECT SyncToken FROM GmailSetup")))
    End Sub

    <Fact> Sub TokenRifiutatoDalCalendario()
        ' The stored token no longer matches CALENDAR_TOKEN, so the calendar answers 401; the run
        ' still reports success, logs Unauthorized and links nothing.
        Sql("UPDATE GmailSetup SET Token=@p0", Token("scaduto"))
        Scadenza(4, 1, "Riunione")
        Sincronizza()
        Assert.Contains("Unauthorized", Log())
        Assert.Empty(Link())
    End Sub
End Class
