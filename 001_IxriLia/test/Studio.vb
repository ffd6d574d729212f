Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The office the tests sync: database StudioTest on the SQL Server stand-in, made from
' 001_IxriLia/schema.sql, and a calendar of its own on the calendar stand-in for each test.
' Needs the environment that scripts/run.sh test sets.
Public Module Studio
    ''' <summary>
    ''' SQL_PORT and SA_PASSWORD must be set before the module is first used, since these fields are
    ''' read only once.
    ''' </summary>
    Public ReadOnly Server As String = "127.0.0.1," & Environment.GetEnvironmentVariable("SQL_PORT")
    Public ReadOnly Password As String = Environment.GetEnvironmentVariable("SA_PASSWORD")
    ''' <summary>
    ''' This is five levels above the test output directory; schema.sql and the stubs folder are
    ''' found from here.
    ''' </summary>
    Public ReadOnly Radice As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../"))
    ''' <summary>
    ''' Prepara resets Calendario and Inizio on each call; Creato makes StudioTest be built only
    ''' once per test process.
    ''' </summary>
    Public Calendario As String, Inizio As Date
    Private Creato As Boolean

    Public Function Sql(q As String, ParamArray valori() As Object) As Object
        Return SqlSu("StudioTest", q, valori)
    End Function

    Public Function Apri(db As String, Optional mars As Boolean = True) As SqlConnection
        ' MARS is on unless mars is False; the caller owns and disposes the open connection.
        Apri = New SqlConnection($"Data Source={Server};Database={db};UID=sa;PWD={Password};MultipleActiveResultSets={mars}")
        Apri.Open()
    End Function

    Public Function SqlSu(db As String, q As String, ParamArray valori() As Object) As Object
        Using cn = Apri(db), cmd As New SqlCommand(q, cn)
            ' Values bind by position, so SqlSu(db, "DELETE FROM T WHERE Id=@p0", 5) sets @p0 to
            ' 5; the result is the first column of the first row, or Nothing when there is no row.
            For i = 0 To valori.Length - 1 : cmd.Parameters.AddWithValue("@p" & i, valori(i)) : Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' An office database with one GmailSetup row on a new calendar; the registry points at the server.
    Public Sub Prepara(Optional db As String = "StudioTest")
        ' Inizio is set one second back, so a log file written in the same second as Prepara still
        ' passes Log's >= test.
        Inizio = Now.AddSeconds(-1)
        Using k = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\IxriLia")
            k.SetValue("NomeServer", Server) : k.SetValue("PassWordDB", Cifrata(Password)) : k.SetValue("Intervallo", "420000")
        End Using
        ' NoTimeSync "1" keeps the service from running the clock commands, as
        ' OraSincronizzataSalvoNoTimeSync checks.
        Registry.LocalMachine.CreateSubKey("Software\PriroRen\VelvirexGoogleSync").SetValue("NoTimeSync", "1")
        ' StudioTest is built only on the first call in the process; any other database is dropped
        ' and rebuilt each time, and the empty Catch ignores dropping one that does not exist.
        If db <> "StudioTest" OrElse Not Creato Then
            Try : SqlSu("master", "DROP DATABASE " & db) : Catch : End Try
            SqlSu("master", "CREATE DATABASE " & db)
            SqlSu(db, IO.File.ReadAllText(Radice & "001_IxriLia/schema.sql"))
            SqlSu(db, "INSERT INTO Studi VALUES ('01', '01234567890'); INSERT INTO Paragenerali VALUES ('01', '');
                INSERT INTO TipiScadenze VALUES (1, 'Udienza'), (2, 'Data esame'), (3, 'Scadenza periodica'), (4, 'Impegno personale'), (5, 'Cancelleria');
                INSERT INTO Giudice VALUES ('G1', 'Verdi'); INSERT INTO OrganiGiud VALUES ('T1', 'Tribunale di Roma'), ('C1', 'Cancelleria civile');
                INSERT INTO AnaPrat VALUES ('01', 'P1', '123/2026', '45/2026', 'Avv. Neri', 'Avv. Gialli', 'C1', 'AB');
                INSERT INTO Parti VALUES ('01', '1', 'Rossi'); INSERT INTO LinkerParti VALUES ('01', 'P1', '1', 1);
                INSERT INTO ControParti VALUES ('01', '1', 'Bianchi'); INSERT INTO LinkerControParti VALUES ('01', 'P1', '1', 1);
                INSERT INTO Abilitazioni VALUES ('01', 'AB', 1, 1, 1, 1, 1, 0)")
            Creato = Creato OrElse db = "StudioTest"
        End If
        ' A new calendar id on each call, so no test sees another test's events.
        Calendario = Guid.NewGuid().ToString("N") & "@example.com"
        ' Prepara empties only these three tables, so a test that changes any other table must
        ' undo it. With GiorniPassato 10, GiorniFuturo 30 and Cancellerie 0, SyncTests expects a
        ' type 5 deadline and one 60 days ahead to stay off the calendar.
        SqlSu(db, "DELETE FROM GmailSetup; DELETE FROM GmailSyncTable; DELETE FROM Scadenze;
            INSERT INTO GmailSetup (CodStudio, CalendarId, Token, InseritaDa, GiorniPassato, GiorniFuturo, Udienze, DateEsame, ScadPer, ImpPers,
              Cancellerie, SigleDaSincronizzare, PraticaConflitti, ModificaVelvirexLex, UdienzeModificateRinvio, UdienzeEliminateEseguite,
              EliminateEseguite, Reminder) VALUES ('01', @p0, @p1, 'AB', 10, 30, 1, 1, 1, 1, 0, 'AB', 'P1', 1, 1, 1, 1, 1)",
            Calendario, Token(Environment.GetEnvironmentVariable("CALENDAR_TOKEN")))
    End Sub

    ' A password as the dialog stores it.
    Public Function Cifrata(password As String) As String
        ' The password is protected with LocalMachine scope and no extra entropy, then Base64
        ' encoded; FrmConfigTests decodes it the same way.
        Return Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.UTF8.GetBytes(password), Nothing, DataProtectionScope.LocalMachine))
    End Function

    ' A fresh OAuth token as GoogleWebAuthorizationBroker stores it.
    Public Function Token(accesso As String) As String
        Return New JObject From {{"access_token", accesso}, {"token_type", "Bearer"}, {"expires_in", 31536000},
            {"Issued", Now}, {"IssuedUtc", Date.UtcNow}}.ToString()
    End Function

    Public Function Scadenza(tipo As Integer, giorni As Integer, motivo As String, Optional avv As String = "AB", Optional privato As Integer = 0) As Integer
        ' Each deadline is on practice P1 from 10:00 to 11:00 on Today plus giorni, and is not
        ' executed; @@IDENTITY returns its Id. For example, Scadenza(4, 1, "x") is a type 4
        ' deadline tomorrow at 10:00.
        Return CInt(Sql("INSERT INTO Scadenze (CodStudio, CodPrat, Tipo, Data, Ora, OraFinita, Tribunale, Avv, Motivo, Eseguita, Istruzioni,
            Giudice, Privato, SedeTrib) VALUES ('01', 'P1', @p0, @p1, '1899-12-30 10:00', '1899-12-30 11:00', 'T1', @p2, @p3, 0, 'Fascicolo',
            'G1', @p4, 'Aula 3'); SELECT @@IDENTITY", tipo, Today.AddDays(giorni), avv, motivo, privato))
    End Function

    ' The stored sync times (and the agenda's, with agenda) go back two minutes, as if the last run were older.
    Public Sub Indietro(Optional agenda As Boolean = True)
        ' With agenda False only GmailSyncTable moves, so agenda rows changed just now stay newer
        ' than the last sync.
        Sql("UPDATE GmailSyncTable SET DataSincronizzazione=@p0" & If(agenda, "; UPDATE Scadenze SET DataUltimaModifica=@p0", ""), Now.AddMinutes(-2))
    End Sub

    ' A call to the calendar stand-in as a phone would make it.
    Public Function Cal(metodo As String, Optional percorso As String = "", Optional corpo As Object = Nothing) As JObject
        Using w As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            w.Headers("Authorization") = "Bearer " & Environment.GetEnvironmentVariable("CALENDAR_TOKEN")
            w.Headers("Content-Type") = "application/json"
            Dim url = Environment.GetEnvironmentVariable("GOOGLE_CALENDAR_BASE_URI") & "calendars/" & Calendario & "/events" & percorso
            ' GET downloads; any other verb sends corpo's JSON, or an empty body when corpo is
            ' Nothing. An empty reply, such as a DELETE gives, returns Nothing.
            Dim r = If(metodo = "GET", w.DownloadString(url), w.UploadString(url, metodo, If(corpo?.ToString(), "")))
            Return If(r = "", Nothing, JObject.Parse(r))
        End Using
    End Function

    Public Function Evento(summary As String, inizio As Date, fine As Date) As JObject
        Return Cal("POST", , New JObject From {{"summary", summary}, {"start", New JObject From {{"dateTime", inizio}}},
            {"end", New JObject From {{"dateTime", fine}}}})
    End Function

    ' The events of the calendar that are not cancelled, by start.
    Public Function Eventi() As List(Of JObject)
        ' singleEvents=true expands recurring events into instances; the sort is on the text of
        ' each start object.
        Return Cal("GET", "?singleEvents=true").Item("items").Cast(Of JObject).OrderBy(Function(e) e("start").ToString()).ToList()
    End Function

    Public Function Righe(q As String) As List(Of Object())
        Righe = New List(Of Object())
        Using cn = Apri("StudioTest"), cmd As New SqlCommand(q, cn)
            Dim r = cmd.ExecuteReader()
            While r.Read()
                Dim v(r.FieldCount - 1) As Object : r.GetValues(v) : Righe.Add(v)
            End While
        End Using
    End Function

    ' What the service wrote to the event log since Prepara.
    Public Function Log() As String
        ' Substring(6) drops a six-character prefix such as local:, leaving the log directory;
        ' every .log file under it written at or after Inizio is concatenated.
        Dim d = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring(6)
        Return String.Concat(IO.Directory.GetFiles(d, "*.log", IO.SearchOption.AllDirectories).
            Where(Function(f) IO.File.GetLastWriteTime(f) >= Inizio).Select(AddressOf IO.File.ReadAllText))
    End Function
End Module
