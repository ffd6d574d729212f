Imports System.Data.SqlClient

Imports Microsoft.Win32

Imports System.Diagnostics
Imports System.Threading
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Calendar.v3
Imports Google.Apis.Calendar.v3.Data
Imports Google.Apis.Calendar.v3.CalendarService.Scope
Imports Google.Apis.Services
Imports Google.Apis

''' <summary>
''' Keeps the deadline records in every user database on a SQL Server instance in step with Google
''' Calendar events, in both directions. Sincronizza lists the databases through master and passes
''' each one to SincronizzaSingoloDB. That method opens the shared connection Cn, checks the server
''' version, corrects the system clock, and runs SincronizzaConfigurazione once for each GmailSetup
''' row. Each configuration pass downloads the calendar's events, then compares three instants
''' truncated to the minute to decide which side wins: the local last change, the last sync time
''' stored in GmailSyncTable, and Google's updated time. Changes are pushed or pulled through
''' AggiornaGoogle, AggiornaVelvirexLex, RinviaUdienza and DaiEseguita, and every helper relies on
''' the module-level Cn and calService being set up for the current pass.
''' </summary>
Module GmailSyncModule
    ''' <summary>
    ''' Connection to the database currently being synchronized. SincronizzaSingoloDB opens it and
    ''' every helper reuses it, so the helpers only work while one database pass is running. Readers
    ''' stay open while other commands run on it, which depends on MultipleActiveResultSets=true in
    ''' the connection string.
    ''' </summary>
    Dim Cn As SqlConnection
    ''' <summary>
    ''' Scope list handed to the OAuth broker. It lives at module level and is filled inside
    ''' SincronizzaConfigurazione before authorization.
    ''' </summary>
    Dim Scopes As IList(Of String) = New List(Of String)
    ''' <summary>
    ''' Calendar API client for the configuration being processed. SincronizzaConfigurazione
    ''' rebuilds it for each configuration, and AggiornaGoogle and AggiornaVelvirexLex read it for
    ''' their insert, update and delete requests.
    ''' </summary>
    Dim calService As CalendarService
    ''' <summary>
    ''' User key passed to the authorization broker; the stored token is looked up and saved under
    ''' this key inside the data store built from the configuration's Token column.
    ''' </summary>
    Private Const UserToAuth As String = "Utente"

    ''' <summary>
    ''' Kind of change requested from the update helpers. Inserimento and Modifica select the
    ''' branches inside AggiornaGoogle and AggiornaVelvirexLex.
    ''' </summary>
    Private Enum TipoRichiesta
        Inserimento = 1
        Modifica = 2
        Rinvio = 4
    End Enum

    ''' <summary>
    ''' Entry point. Returns True only when no exception occurred while listing databases and
    ''' SincronizzaSingoloDB returned True for every database.
    ''' </summary>
    Public Function Sincronizza() As Boolean
        Dim CnM As SqlConnection
        Dim StrConnect As String
        Dim Comm As SqlCommand
        Dim Rc As SqlDataReader

        Dim strSql As String
        Dim NomeServer As String
        Dim PasswordDB As String
        Dim tutteSincronizzate As Boolean
        tutteSincronizzate = True

        Try

            ' Server name and sa password come from the service's key under LocalMachine. If the
            ' key is absent, OpenSubKey returns Nothing, GetValue then raises, and the outer Catch
            ' logs the error and returns False.
            Using k = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\IxriLia")
                NomeServer = k.GetValue("NomeServer", "")
                PasswordDB = k.GetValue("PassWordDB", "")
            End Using
            'La password è salvata cifrata con DPAPI per l'intera macchina
            If PasswordDB <> "" Then PasswordDB = Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(PasswordDB), Nothing, Security.Cryptography.DataProtectionScope.LocalMachine))

            ' Connects to master as sa, only to enumerate databases; each database later gets its
            ' own connection built from the same server and password. Connect Timeout is in
            ' seconds.
            StrConnect = "Data Source=" & NomeServer & ";Database=Master;Persist Security Info=True;PWD=" & PasswordDB & ";UID=sa;MultipleActiveResultSets=true; Connect Timeout=100"

            CnM = New SqlConnection(StrConnect)

            CnM.Open()

            ' Skips the system databases and two sample databases, comparing upper-cased names so
            ' case does not matter. Every other database is treated as a synchronization
            ' candidate.
            strSql = "SELECT name FROM sysdatabases WHERE UPPER(name)<>'MASTER' AND UPPER(name)<>'MODEL' AND UPPER(name)<>'MSDB' AND UPPER(name)<>'NORTHWIND' AND UPPER(name)<>'PUBS' AND UPPER(name)<>'TEMPDB' ORDER BY NAME"

            Comm = New SqlCommand(strSql, CnM)
            Rc = Comm.ExecuteReader

            ' Databases are processed one after another. A failure only clears the overall result;
            ' it does not stop the loop, so later databases are still synchronized.
            While Rc.Read()
                If Not SincronizzaSingoloDB(Rc("Name"), NomeServer, PasswordDB) Then
                    tutteSincronizzate = False
                End If
            End While

            Rc.Close()
            CnM.Close()

        Catch ex As Exception
            ' "x" in the configuration slot of the log marks an error that belongs to no specific
            ' configuration.
            ScriviLog(ex.Message, ex.StackTrace & ex.Source, "x")
            tutteSincronizzate = False
        End Try

        Return tutteSincronizzate

    End Function

    ''' <summary>
    ''' Synchronizes every Google configuration stored in one database. It returns False when the
    ''' connection cannot be opened, when the server's major version is below 9, or when SistemaOra
    ''' rejects the clock.
    ''' </summary>
    Private Function SincronizzaSingoloDB(ByVal NomeDataBase As String, ByVal NomeServer As String, ByVal PasswordDB As String) As Boolean

        Dim StrConnect As String
        Dim COMM As SqlCommand
        Dim RCGmail As SqlDataReader
        Dim RCVersione As SqlDataReader


        Try
            ' Assigning to the function name sets the return value early, so the Exit Function and
            ' the normal end below return True unless a later branch changes it.
            SincronizzaSingoloDB = True
            Try
                StrConnect = "Data Source=" & NomeServer & ";Database=" & NomeDataBase & ";Persist Security Info=True;PWD=" & PasswordDB & ";UID=sa;MultipleActiveResultSets=true; Connect Timeout=100"

                ' Replaces the shared Cn used by all helpers. The previous database's connection
                ' was already closed at the end of its own pass.
                Cn = New SqlConnection(StrConnect)
                Cn.Open()

            Catch ex As Exception
                ScriviLog(ex.Message, ex.StackTrace, "x")
                SincronizzaSingoloDB = False
                Exit Function

            End Try

            'Controllo Cambio Versione

            COMM = New SqlCommand("SELECT SERVERPROPERTY('productversion') As Versione", Cn)
            ' SERVERPROPERTY('productversion') returns a dotted string that is read from its
            ' single row.
            RCVersione = COMM.ExecuteReader
            RCVersione.Read()

            ' Only the major part is compared. For example, "9.00.5000.00" splits to "9" and
            ' passes, while "8.00.2039" gives 8 and is refused.
            Dim arrVersione() As String = Split(RCVersione!Versione, ".")
            If CInt(arrVersione(0)) < 9 Then
                ScriviLog("Impossibile eseguire questo servizio con SQL SERVER 2000, effettuare l'upgrade alla versione più recente supportata da VelvirexLex (minimo SQL SERVER 2005 Express Edition)", "", "x")
                RCVersione.Close()
                Cn.Close()
                Return False
            End If
            RCVersione.Close()

            ' Each GmailSetup row is joined to its Studi row to get PIVA, which is later sent as
            ' UserIp on every Calendar request for that configuration.
            COMM = New SqlCommand("SELECT GmailSetup.*, Studi.PIVA FROM GmailSetup INNER JOIN Studi ON GmailSetup.CodStudio=studi.Codice", Cn)
            RCGmail = COMM.ExecuteReader
            ' The clock is corrected once per database, and only when the database has at least
            ' one configuration.
            If RCGmail.HasRows Then
                'Sistemo l'ora, così evito di dover sistemare e chiamare sistema ora per ogni configurazione
                If Not SistemaOra() Then
                    RCGmail.Close()
                    Cn.Close()
                    Return False
                End If
                ' RCGmail stays open while each configuration runs many other commands on Cn,
                ' which MARS allows. The live reader row is passed as calRc, so its columns are
                ' read directly from the current row. Closing Cn below also ends this reader.
                While RCGmail.Read
                    SincronizzaConfigurazione(RCGmail)
                End While
            Else
                RCGmail.Close()
            End If

            Cn.Close()


        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, "x")
            Cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Refuses to synchronize unless the machine's standard time zone offset is exactly one hour.
    ''' Unless disabled in the registry, it also reconfigures and resyncs Windows Time. It returns
    ''' False only for the wrong time zone.
    ''' </summary>
    Private Function SistemaOra() As Boolean

        Try

            Dim TimeZoneCorrente As TimeZone

            TimeZoneCorrente = TimeZone.CurrentTimeZone

            SistemaOra = True

            Dim OreFusoOrario As Long
            ' Hours is the whole-hour part of the offset. When daylight saving time is active, one
            ' hour is removed. For example, a summer offset of +2 with DST gives 1 and passes, a
            ' winter +1 without DST gives 1, and a +0 zone gives 0 and is refused.
            OreFusoOrario = TimeZoneCorrente.GetUtcOffset(Now).Hours
            If TimeZoneCorrente.IsDaylightSavingTime(Now) Then OreFusoOrario = OreFusoOrario - 1

            If OreFusoOrario <> 1 Then
                ScriviLog("Fuso orario non corretto, impossibile effettuare sincronizzazione", "", "x")
                SistemaOra = False
                Exit Function
            End If

            ' Clock correction is on by default. It is turned off only when the NoTimeSync value
            ' under the program's LocalMachine key equals "1"; a missing key or value leaves it
            ' on.
            Dim OraInternet As Boolean
            OraInternet = True
            'apro la chiave di registro
            Using k = Registry.LocalMachine.OpenSubKey("Software\PriroRen\VelvirexGoogleSync")
                If Not k Is Nothing Then
                    If k.GetValue("NoTimeSync", "0") = "1" Then OraInternet = False
                End If
            End Using

            ' Stops the time service, sets a manual NTP peer list, marks the source reliable,
            ' restarts the service and forces a resync. Each Shell call runs hidden and waits for
            ' completion (Wait = True), so the steps run in this order. Changing the service needs
            ' administrative rights.
            If OraInternet Then
                Shell("net stop w32time", vbHide, True)
                Shell("w32tm /config /syncfromflags:manual /manualpeerlist:""0.it.pool.ntp.org,1.it.pool.ntp.org,2.it.pool.ntp.org""", vbHide, True)
                Shell("w32tm /config /reliable:yes", vbHide, True)
                Shell("net start w32time", vbHide, True)
                Shell("w32tm /resync", vbHide, True)
            End If

        Catch ex As Exception
            ' An exception after the time zone check is only logged, and the function returns the
            ' value already assigned to SistemaOra.
            ScriviLog(ex.Message, ex.StackTrace, "x")
        End Try

    End Function

    ''' <summary>
    ''' Runs a full two-way sync for one GmailSetup row. It authorizes and builds calService, then
    ''' collects Google events. Next it walks the local deadlines in the window and afterwards the
    ''' Google events that matched none of them. It then removes remote events whose local deadline
    ''' is gone or done, and finally stores the new sync token. An exception aborts the rest of this
    ''' configuration only.
    ''' </summary>
    Private Sub SincronizzaConfigurazione(ByVal calRc As SqlDataReader)

        Dim strSql As String
        Dim Comm As SqlCommand
        Dim listGoogleEvents As List(Of [Event])
        Dim remoteEvent As [Event] = Nothing
        Dim credential As UserCredential
        Dim DataEventoGoogle As Date
        Dim DataUltimaModificaGoogle As Date
        Dim DataUltimaModificaVelvirexLex As Date
        Dim Service As BaseClientService.Initializer
        Dim idGoogle As String = Nothing
        Dim idScadenza As String = Nothing
        Dim myMyIDataStore As myIDataStore
        Dim remRequest As EventReminder
        Dim remData_Vuoto As [Event].RemindersData
        Dim remData_PopUp As [Event].RemindersData
        Dim Adapter As SqlDataAdapter
        Dim dtbScadenze As DataTable
        Dim requestDelete As EventsResource.DeleteRequest
        Dim requestGet As EventsResource.GetRequest
        Dim rowScadenza As DataRow

        Try

            ' Data store that feeds the OAuth broker the token saved in the configuration's Token
            ' column.
            myMyIDataStore = New myIDataStore(calRc!Token)
            remData_Vuoto = New [Event].RemindersData
            remData_PopUp = New [Event].RemindersData
            remRequest = New EventReminder
            dtbScadenze = New DataTable

            ' OAuth client identity of the application, used together with the stored user token
            ' to authorize calendar access.
            Dim secrets As ClientSecrets = New ClientSecrets With {.ClientSecret = "YOUR_CLIENT_SECRET", .ClientId = "YOUR_CLIENT_ID.apps.googleusercontent.com"}
            ' Requests read/write access to calendars.
            Scopes.Add(CalendarService.Scope.Calendar)
            ' .Result blocks until authorization finishes. AuthorizeAsync reuses a token stored
            ' under UserToAuth in the data store when one is available.
            credential = GoogleWebAuthorizationBroker.AuthorizeAsync(secrets, Scopes, UserToAuth, CancellationToken.None, myMyIDataStore).Result

            'Create Google Calendar API service.
            Service = New BaseClientService.Initializer()
            Service.HttpClientInitializer = credential
            Service.ApplicationName = "VelvirexGoogleCal"

            calService = New CalendarService(Service)

            ' Builds two reminder sets. The first turns off defaults and has no overrides, so
            ' events get no reminders. The second adds one popup at 0 minutes, meaning at event
            ' start. AggiornaGoogle picks one of them according to the configuration's Reminder
            ' flag.
            remData_Vuoto.UseDefault = False
            remData_PopUp.UseDefault = False
            remRequest.Method = "popup"
            remRequest.Minutes = 0
            remData_PopUp.Overrides = New List(Of EventReminder)
            remData_PopUp.Overrides.Add(remRequest)

            ' First listing: the whole calendar, including deleted events, with recurring events
            ' returned as their master event rather than expanded into instances.
            Dim request As EventsResource.ListRequest = calService.Events.List(calRc("CalendarId"))
            request.UserIp = calRc!PIVA
            request.SingleEvents = False 'REQUEST VUOTO PERCHE' NON USO PIU' SYNCTOKEN
            ' Largest page size; any further pages are fetched through NextPageToken below.
            request.MaxResults = 2500 'gestione paginatto
            request.ShowDeleted = True

            If Nn(calRc!SyncToken) <> "" Then
                'Non imposto data minima, uso synctoken
            End If
            Dim NuovoSyncToken As String

            Dim events As Events
            Try
                ' A 410 Gone reply means the sync token is no longer valid. The request is then
                ' repeated with an empty token to get a full listing; any other API error
                ' propagates to the outer Catch.
                events = request.Execute()
            Catch ex As Google.GoogleApiException
                If ex.HttpStatusCode = System.Net.HttpStatusCode.Gone Then
                    'Bisogna sincronizzare tutto, ossia cancellare synctoken
                    request.SyncToken = ""
                    events = request.Execute()
                Else
                    Throw
                End If
            End Try

            ' Accumulates every page of the first listing into one list, which the later phases
            ' search by Id.
            listGoogleEvents = events.Items.ToList

            ' VB string comparison treats Nothing as "", so the loop ends when NextPageToken is
            ' either Nothing or empty.
            While events.NextPageToken <> ""

                request.PageToken = events.NextPageToken
                events = request.Execute()
                listGoogleEvents.AddRange(events.Items.ToList)

            End While

            ' Google returns NextSyncToken only on the last page. It is saved to GmailSetup at the
            ' end of the method.
            NuovoSyncToken = events.NextSyncToken

            'seconda fase: richiedo nuovamente gli eventi singoli nell'intervallo configurato, per gestire le eliminazioni definitive, situazione che non è gestita dal SyncToken
            request = calService.Events.List(calRc("CalendarId"))
            request.UserIp = calRc!PIVA
            request.SingleEvents = True
            request.ShowDeleted = True
            request.MaxResults = 2500 'gestione paginatto

            ' The window runs from today minus GiorniPassato days to today plus GiorniFuturo days,
            ' both counted from midnight. For example, 30 and 90 give a range of 120 days around
            ' today. The local query below uses the same bounds.
            request.TimeMax = DateAdd(DateInterval.Day, calRc!GiorniFuturo, Now.Date)
            request.TimeMin = DateAdd(DateInterval.Day, -calRc!GiorniPassato, Now.Date)

            events = request.Execute()

            For Each myEvente As [Event] In events.Items.ToList
                remoteEvent = Nothing
                Try
                    ' Find returns Nothing when no event has this Id, so the empty Catch only
                    ' guards against an exception thrown during the search.
                    remoteEvent = listGoogleEvents.Find(Function(x) x.Id = myEvente.Id)
                Catch ex As Exception
                End Try
                ' Only instances of a recurring series (RecurringEventId set) that are not yet in
                ' the list are added. Non-recurring events were already included by the first
                ' listing.
                If remoteEvent Is Nothing AndAlso myEvente.RecurringEventId <> "" Then
                    listGoogleEvents.Add(myEvente)
                End If
            Next
            ' Remaining pages of the second listing go through the same merge.
            While events.NextPageToken <> ""

                request.PageToken = events.NextPageToken
                events = request.Execute()

                For Each myEvente As [Event] In events.Items.ToList
                    remoteEvent = Nothing
                    Try
                        remoteEvent = listGoogleEvents.Find(Function(x) x.Id = myEvente.Id)
                    Catch ex As Exception
                    End Try
                    If remoteEvent Is Nothing AndAlso myEvente.RecurringEventId <> "" Then
                        listGoogleEvents.Add(myEvente)
                    End If
                Next
            End While


            ''''''ESAME INSERIMENTI/MODIFICHE LATO TECNOLEX

            strSql = CreaSql(calRc)
            ' The SQL comes from CreaSql and expects four parameters, all filled below: the window
            ' bounds, the studio code and the user code used for the private-motive rule.
            Adapter = New SqlDataAdapter(strSql, Cn)

            Adapter.SelectCommand.Parameters.Add("DallaData", SqlDbType.DateTime).Value = DateAdd(DateInterval.Day, -calRc!GiorniPassato, Now.Date)
            Adapter.SelectCommand.Parameters.Add("AllaData", SqlDbType.DateTime).Value = DateAdd(DateInterval.Day, calRc!GiorniFuturo, Now.Date)
            Adapter.SelectCommand.Parameters.AddWithValue("CodStudio", calRc("CodStudio"))
            Adapter.SelectCommand.Parameters.AddWithValue("InseritaDa", calRc("InseritaDa"))

            ' Loads all matching deadlines into memory before any update, so the loop below can
            ' change Scadenze rows while it iterates.
            Adapter.Fill(dtbScadenze)

            ' For each open local deadline, the code first checks whether it is already linked to
            ' a Google event through GmailSyncTable.
            For Each rowScadenza In dtbScadenze.Rows
                ' On a match, idGoogle receives the linked event Id and DataUltimaModificaGoogle
                ' receives the link's last sync time (DataSincronizzazione), despite its name.
                ' When there is no match both keep their previous values.
                If CercaIdScadenzaGoogle(calRc("Id"), rowScadenza("Id"), idGoogle, DataUltimaModificaGoogle) Then
                    'Controllo se sono riuscito ad estrarre la modifica
                    Try
                        ' If Find throws, remoteEvent keeps the value from the previous step; when
                        ' no event matches, Find returns Nothing.
                        remoteEvent = listGoogleEvents.Find(Function(x) x.Id = idGoogle)
                    Catch ex As Exception
                    End Try
                    ' The linked event appeared in neither listing, so its current state is
                    ' unknown until it is fetched directly.
                    If remoteEvent Is Nothing Then
                        'Evento Inesistente nella ricerca
                        'Aggiorno solo se l'evento di Google è più vecchio di 1 minuto rispetto alla scadenza
                        If Not IsDBNull(rowScadenza("DataUltimaModifica")) Then
                            DataUltimaModificaVelvirexLex = rowScadenza("DataUltimaModifica")
                            ' Seconds are cut off so that writes within the same minute compare as
                            ' equal. For example, local 10:15:40 and sync 10:15:05 both become
                            ' 10:15 and nothing happens, while local 10:16 against sync 10:15
                            ' triggers the fetch.
                            DataUltimaModificaGoogle = New Date(DataUltimaModificaGoogle.Year, DataUltimaModificaGoogle.Month, DataUltimaModificaGoogle.Day, DataUltimaModificaGoogle.Hour, DataUltimaModificaGoogle.Minute, 0)
                            DataUltimaModificaVelvirexLex = New Date(DataUltimaModificaVelvirexLex.Year, DataUltimaModificaVelvirexLex.Month, DataUltimaModificaVelvirexLex.Day, DataUltimaModificaVelvirexLex.Hour, DataUltimaModificaVelvirexLex.Minute, 0)
                            If DataUltimaModificaVelvirexLex > DataUltimaModificaGoogle Then
                                ' Fetches the event by Id. NotFound and Gone are treated as "event
                                ' no longer exists"; any other API error is rethrown and aborts
                                ' this configuration.
                                requestGet = calService.Events.Get(calRc("CalendarId"), idGoogle)
                                Try
                                    remoteEvent = requestGet.Execute()
                                Catch ex As Google.GoogleApiException
                                    If ex.HttpStatusCode <> System.Net.HttpStatusCode.NotFound AndAlso ex.HttpStatusCode <> System.Net.HttpStatusCode.Gone Then Throw
                                    remoteEvent = Nothing
                                End Try

                                ' An event that is missing or cancelled on Google has its link
                                ' dropped and a new event created from the local row. A
                                ' still-existing event is updated, passing its current Sequence.
                                If remoteEvent Is Nothing Then
                                    'Evento non più presente su Google: elimino il collegamento e lo reinserisco
                                    CancellaRecordSync(calRc("Id"), rowScadenza("Id"), idGoogle)
                                    AggiornaGoogle(TipoRichiesta.Inserimento, "", rowScadenza, calRc, remData_Vuoto, remData_PopUp, 0)

                                ElseIf remoteEvent.Status.ToUpper = "cancelled".ToUpper Then
                                    'Evento cancellato su Google: elimino il collegamento e lo reinserisco
                                    CancellaRecordSync(calRc("Id"), rowScadenza("Id"), idGoogle)
                                    AggiornaGoogle(TipoRichiesta.Inserimento, "", rowScadenza, calRc, remData_Vuoto, remData_PopUp, 0)
                                Else
                                    AggiornaGoogle(TipoRichiesta.Modifica, idGoogle, rowScadenza, calRc, remData_Vuoto, remData_PopUp, remoteEvent.Sequence)
                                End If
                            End If
                        End If
                    Else
                        'Evento Esistente nella ricerca
                        'Eliminiamo l'evento dalla lista degli eventi provenienti da Google
                        listGoogleEvents.Remove(remoteEvent)
                        ' The matched event has already been removed from listGoogleEvents, so the
                        ' later loop over remaining events never sees it again. Status is compared
                        ' upper-cased; statuses other than cancelled and confirmed fall through
                        ' with no action.
                        Select Case remoteEvent.Status.ToUpper
                            Case "cancelled".ToUpper
                                'Se la modifica in VelvirexLex è la più recente reinserisco l'evento, altrimenti do la scadenza per eseguita
                                DataUltimaModificaVelvirexLex = If(IsDBNull(rowScadenza("DataUltimaModifica")), DataUltimaModificaGoogle, rowScadenza("DataUltimaModifica"))
                                ' When the local row has no modification time, the line above
                                ' substituted the sync time, so the comparison below ties and
                                ' Google's cancellation wins.
                                DataUltimaModificaGoogle = New Date(DataUltimaModificaGoogle.Year, DataUltimaModificaGoogle.Month, DataUltimaModificaGoogle.Day, DataUltimaModificaGoogle.Hour, DataUltimaModificaGoogle.Minute, 0)
                                DataUltimaModificaVelvirexLex = New Date(DataUltimaModificaVelvirexLex.Year, DataUltimaModificaVelvirexLex.Month, DataUltimaModificaVelvirexLex.Day, DataUltimaModificaVelvirexLex.Hour, DataUltimaModificaVelvirexLex.Minute, 0)
                                ' If the local row changed after the last sync, the event is
                                ' recreated on Google. Otherwise the cancellation is accepted and
                                ' the deadline is marked done: hearings (Tipo 1) follow
                                ' UdienzeEliminateEseguite, and every other type follows
                                ' EliminateEseguite.
                                If DataUltimaModificaVelvirexLex > DataUltimaModificaGoogle Then
                                    CancellaRecordSync(calRc("Id"), rowScadenza("Id"), idGoogle)
                                    AggiornaGoogle(TipoRichiesta.Inserimento, "", rowScadenza, calRc, remData_Vuoto, remData_PopUp, 0)
                                ElseIf rowScadenza("Tipo") = 1 Then
                                    If calRc!UdienzeEliminateEseguite Then
                                        DaiEseguita(rowScadenza("Id"))
                                    End If
                                ElseIf calRc!EliminateEseguite Then
                                    DaiEseguita(rowScadenza("Id"))
                                End If
                            Case "confirmed".ToUpper
                                'Confronto le tre date: ultima modifica VelvirexLex, ultima sincronizzazione e ultima modifica su Google
                                DataEventoGoogle = Date.Parse(remoteEvent.UpdatedRaw)
                                ' A null local modification time is treated as equal to the sync
                                ' time, so the local row never counts as newer.
                                If IsDBNull(rowScadenza("DataUltimaModifica")) Then
                                    DataUltimaModificaVelvirexLex = DataUltimaModificaGoogle
                                Else
                                    DataUltimaModificaVelvirexLex = rowScadenza("DataUltimaModifica")
                                End If
                                DataUltimaModificaGoogle = New Date(DataUltimaModificaGoogle.Year, DataUltimaModificaGoogle.Month, DataUltimaModificaGoogle.Day, DataUltimaModificaGoogle.Hour, DataUltimaModificaGoogle.Minute, 0)
                                DataUltimaModificaVelvirexLex = New Date(DataUltimaModificaVelvirexLex.Year, DataUltimaModificaVelvirexLex.Month, DataUltimaModificaVelvirexLex.Day, DataUltimaModificaVelvirexLex.Hour, DataUltimaModificaVelvirexLex.Minute, 0)
                                ' All three instants are truncated to the minute before the rules
                                ' below compare them.
                                DataEventoGoogle = New Date(DataEventoGoogle.Year, DataEventoGoogle.Month, DataEventoGoogle.Day, DataEventoGoogle.Hour, DataEventoGoogle.Minute, 0)

                                ' Google wins when the local row has not changed since the last
                                ' sync, Google changed after it, and the configuration allows
                                ' local edits. For example, sync 10:15, local 10:15 and Google
                                ' 11:02 pulls the event into the local row.
                                If DataUltimaModificaVelvirexLex = DataUltimaModificaGoogle And DataUltimaModificaGoogle < DataEventoGoogle AndAlso CBool(calRc!ModificaVelvirexLex) Then
                                    'Aggiorno su Tecnolex
                                    If rowScadenza("Tipo") = 1 Then
                                        'è un'udienza
                                        If calRc!UdienzeModificateRinvio Then

                                            ' For a hearing with UdienzeModificateRinvio set, a
                                            ' timed event whose date differs from the row's date
                                            ' becomes a postponement: a new row is created and the
                                            ' old one is marked done. A same-date change, or an
                                            ' all-day event, is a plain field update.
                                            If remoteEvent.Start.DateTime IsNot Nothing AndAlso CDate(rowScadenza!Data) <> CDate(Format(remoteEvent.Start.DateTime, "dd/MM/yyyy")) Then
                                                RinviaUdienza(rowScadenza!Id, remoteEvent, calRc)
                                            Else
                                                AggiornaVelvirexLex(TipoRichiesta.Modifica, remoteEvent, rowScadenza, calRc)
                                            End If
                                        Else
                                            AggiornaVelvirexLex(TipoRichiesta.Modifica, remoteEvent, rowScadenza, calRc)
                                        End If
                                    Else
                                        AggiornaVelvirexLex(TipoRichiesta.Modifica, remoteEvent, rowScadenza, calRc)
                                    End If
                                End If
                                ' Both sides changed after the sync, and the local change wins.
                                ' For example, sync 10:15, local 10:20 and Google 10:30 pushes the
                                ' local row to Google.
                                If (DataUltimaModificaVelvirexLex > DataUltimaModificaGoogle) And (DataUltimaModificaGoogle < DataEventoGoogle) Then
                                    'Aggiorno su Google
                                    AggiornaGoogle(TipoRichiesta.Modifica, idGoogle, rowScadenza, calRc, remData_Vuoto, remData_PopUp, remoteEvent.Sequence)
                                End If
                                ' Only the local row changed (Google's time equals the sync time),
                                ' so it is pushed. These rules cannot overlap with the pull rule
                                ' above, because that one needs local equal to sync while these
                                ' need local newer.
                                If (DataUltimaModificaVelvirexLex > DataUltimaModificaGoogle) And (DataUltimaModificaGoogle = DataEventoGoogle) Then
                                    'Devo risincronizzare su Google....
                                    AggiornaGoogle(TipoRichiesta.Modifica, idGoogle, rowScadenza, calRc, remData_Vuoto, remData_PopUp, remoteEvent.Sequence)
                                End If

                        End Select
                    End If
                Else
                    'Scadenza non presente nella tabella GmailSync ==> la inserisco su Google
                    AggiornaGoogle(TipoRichiesta.Inserimento, "", rowScadenza, calRc, remData_Vuoto, remData_PopUp, 0)
                End If
            Next

            ' The in-memory deadline table is no longer needed, because the remaining phases look
            ' rows up one at a time.
            dtbScadenze = Nothing
            Adapter = Nothing

            '---------------------------------------------------------------------------------------------------------------------------------
            For Each remoteEvent In listGoogleEvents

                ' listGoogleEvents now holds only events that matched no local deadline in the
                ' window: linked rows outside it, done or deleted rows, events created on Google,
                ' and recurring masters.
                If remoteEvent.Status.ToUpper = "confirmed".ToUpper Then
                    'Evento non ricorrente
                    If remoteEvent.Recurrence Is Nothing Then
                        ' A link found by Google Id sets idScadenza and the sync time. An unlinked
                        ' confirmed event is new on Google and is inserted locally only when
                        ' ModificaVelvirexLex allows it.
                        If CercaIdScadenzaVelvirexLex(calRc("Id"), idScadenza, remoteEvent.Id, DataUltimaModificaGoogle) Then
                            ' Linked events are handled only when their start falls inside the
                            ' configured window. All-day events have a null Start.DateTime, so the
                            ' comparison is not True and they are skipped here.
                            Dim dataLimite As Date = DateAdd(DateInterval.Day, -calRc!GiorniPassato, Now.Date)
                            'Considero solo gli eventi nell'intervallo di giorni configurato
                            If remoteEvent.Start.DateTime >= dataLimite And remoteEvent.Start.DateTime <= DateAdd(DateInterval.Day, calRc!GiorniFuturo, Now.Date) Then
                                ' Reloads the full Scadenze row, because the linked deadline may
                                ' be done, deleted or outside the earlier query.
                                rowScadenza = CercaScadenzaVelvirexLex(idScadenza)
                                If Not rowScadenza Is Nothing Then
                                    ' An open deadline goes through the same three-timestamp rules
                                    ' as the first phase. A deadline already marked done has its
                                    ' Google event deleted.
                                    If rowScadenza!Eseguita = 0 Then
                                        DataEventoGoogle = Date.Parse(remoteEvent.UpdatedRaw)
                                        If IsDBNull(rowScadenza("DataUltimaModifica")) Then
                                            DataUltimaModificaVelvirexLex = DataUltimaModificaGoogle
                                        Else
                                            DataUltimaModificaVelvirexLex = rowScadenza("DataUltimaModifica")
                                        End If
                                        DataUltimaModificaGoogle = New Date(DataUltimaModificaGoogle.Year, DataUltimaModificaGoogle.Month, DataUltimaModificaGoogle.Day, DataUltimaModificaGoogle.Hour, DataUltimaModificaGoogle.Minute, 0)
                                        DataUltimaModificaVelvirexLex = New Date(DataUltimaModificaVelvirexLex.Year, DataUltimaModificaVelvirexLex.Month, DataUltimaModificaVelvirexLex.Day, DataUltimaModificaVelvirexLex.Hour, DataUltimaModificaVelvirexLex.Minute, 0)
                                        DataEventoGoogle = New Date(DataEventoGoogle.Year, DataEventoGoogle.Month, DataEventoGoogle.Day, DataEventoGoogle.Hour, DataEventoGoogle.Minute, 0)
                                        ' Same pull rule as in the first phase. Here the row is
                                        ' loaded without the practice joins, so it carries only
                                        ' Scadenze columns.
                                        If DataUltimaModificaVelvirexLex = DataUltimaModificaGoogle And DataUltimaModificaGoogle < DataEventoGoogle AndAlso CBool(calRc!ModificaVelvirexLex) Then
                                            'Aggiorno su Tecnolex (per sicurezza)
                                            AggiornaVelvirexLex(TipoRichiesta.Modifica, remoteEvent, rowScadenza, calRc)
                                        End If
                                        ' Local change after the sync wins over a later Google
                                        ' change, as in the first phase.
                                        If (DataUltimaModificaVelvirexLex > DataUltimaModificaGoogle) And (DataUltimaModificaGoogle < DataEventoGoogle) Then
                                            'Aggiorno su Google
                                            AggiornaGoogle(TipoRichiesta.Modifica, remoteEvent.Id, rowScadenza, calRc, remData_Vuoto, remData_PopUp, remoteEvent.Sequence)
                                        End If
                                        ' Only the local side changed since the sync, so it is
                                        ' pushed.
                                        If (DataUltimaModificaVelvirexLex > DataUltimaModificaGoogle) And (DataUltimaModificaGoogle = DataEventoGoogle) Then
                                            'Devo risincronizzare su Google....
                                            AggiornaGoogle(TipoRichiesta.Modifica, remoteEvent.Id, rowScadenza, calRc, remData_Vuoto, remData_PopUp, remoteEvent.Sequence)
                                        End If
                                    Else
                                        'LA scadenza inserita è eseguita, quindi devo cancellare su Google
                                        requestDelete = calService.Events.Delete(calRc("calendarid"), remoteEvent.Id)
                                        ' Events are deleted on behalf of the studio's PIVA, like
                                        ' every other request in this configuration.
                                        requestDelete.UserIp = calRc!PIVA
                                        requestDelete.Execute()
                                    End If
                                Else
                                    'La scadenza inserita è stata eliminata su VelvirexLex: l'evento deve essere cancellato
                                    requestDelete = calService.Events.Delete(calRc("calendarid"), remoteEvent.Id)
                                    ' The link points to a deadline that no longer exists locally,
                                    ' so its event is removed from the calendar.
                                    requestDelete.UserIp = calRc!PIVA
                                    requestDelete.Execute()


                                End If
                            End If
                        ElseIf calRc!ModificaVelvirexLex Then
                            'Evento nuovo su Google: lo inserisco in VelvirexLex
                            AggiornaVelvirexLex(TipoRichiesta.Inserimento, remoteEvent, Nothing, calRc)
                        End If
                    Else
                        'Non può essere confermato e RecuringEvent
                    End If

                Else
                    'Evento cancellato su Google: se collegato a una scadenza la do per eseguita secondo configurazione
                    If CercaIdScadenzaVelvirexLex(calRc("Id"), idScadenza, remoteEvent.Id, DataUltimaModificaGoogle) Then
                        rowScadenza = CercaScadenzaVelvirexLex(idScadenza)
                        ' AndAlso keeps a missing row from being dereferenced.
                        If rowScadenza IsNot Nothing AndAlso rowScadenza!Eseguita = 0 Then
                            If rowScadenza("Tipo") = 1 Then
                                If calRc!UdienzeEliminateEseguite Then
                                    DaiEseguita(idScadenza)
                                End If
                            Else
                                If calRc!EliminateEseguite Then
                                    DaiEseguita(idScadenza)
                                End If
                            End If
                        End If
                    End If
                End If

            Next
            '---------------------------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------------------------

            'Cancello gli eventi cancellati o eseguiti lato tecnolex
            strSql = "SELECT GmailSyncTable.*, Scadenze.ID"
            ' Selects the links of this configuration whose deadline no longer exists for the same
            ' studio or has been marked done, including any that the loops above just marked done.
            strSql = strSql & " FROM GmailSyncTable INNER JOIN GmailSetup ON GmailSyncTable.IdConfigurazione = GmailSetup.Id LEFT OUTER JOIN"
            strSql = strSql & " Scadenze ON GmailSyncTable.IdScadenzaVelvirexLex = Scadenze.ID AND GmailSetup.CodStudio = Scadenze.CodStudio"
            strSql = strSql & " WHERE (GmailSyncTable.IdConfigurazione = @IdConfigurazione) AND ((Scadenze.ID IS NULL) OR (Scadenze.Eseguita=1))"

            Comm = New SqlCommand(strSql, Cn)
            Comm.Parameters.AddWithValue("IdConfigurazione", calRc("id"))
            Dim rc As SqlDataReader
            rc = Comm.ExecuteReader
            ' Google events are deleted first, and only then are the link rows removed with the
            ' same filter. If an unexpected API error stops the deletes, the links stay and are
            ' retried on the next run.
            If rc.HasRows Then
                While rc.Read()
                    Try
                        ' NotFound and Gone mean the event is already gone, so those errors are
                        ' ignored and the loop continues.
                        requestDelete = calService.Events.Delete(calRc("calendarId"), rc("IdScadenzaGmail"))
                        requestDelete.UserIp = calRc!PIVA
                        requestDelete.Execute()
                    Catch ex As Google.GoogleApiException When ex.HttpStatusCode = System.Net.HttpStatusCode.NotFound OrElse ex.HttpStatusCode = System.Net.HttpStatusCode.Gone
                        'Evento già eliminato su Google
                    End Try
                End While

                ' The DELETE runs while rc is still open on Cn, which MARS permits, and it reuses
                ' the SELECT's join and filter exactly.
                strSql = "DELETE GmailSyncTable"
                strSql = strSql & " FROM GmailSyncTable INNER JOIN GmailSetup ON GmailSyncTable.IdConfigurazione = GmailSetup.Id LEFT OUTER JOIN"
                strSql = strSql & " Scadenze ON GmailSyncTable.IdScadenzaVelvirexLex = Scadenze.ID AND GmailSetup.CodStudio = Scadenze.CodStudio"
                strSql = strSql & " WHERE (GmailSyncTable.IdConfigurazione = @IdConfigurazione) AND ((Scadenze.ID IS NULL) OR (Scadenze.Eseguita=1))"

                Comm = New SqlCommand(strSql, Cn)
                Comm.Parameters.AddWithValue("IdConfigurazione", calRc("id"))
                Comm.ExecuteNonQuery()


            End If
            rc.Close()

            ' allineo il SyncToken di GmailSetup
            Comm = New SqlCommand("UPDATE GmailSetup SET SyncToken=@SyncToken WHERE ID=@Id", Cn)
            ' Stores the token from the last page of the first listing, or "" when Google returned
            ' none.
            Comm.Parameters.AddWithValue("SyncToken", If(NuovoSyncToken, ""))
            Comm.Parameters.AddWithValue("Id", calRc("Id"))
            Comm.ExecuteNonQuery()

        Catch ex As Exception
            ' Any error aborts the rest of this configuration and skips the token update. The
            ' caller then moves on to the next GmailSetup row.
            ScriviLog(ex.Message, ex.StackTrace, Nn(calRc("ID")))
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the link for a local deadline. It returns True and fills idGoogle and DataSync by
    ''' reference. When there is no link it returns False and leaves both outputs unchanged. Errors
    ''' are logged and rethrown to the caller.
    ''' </summary>
    Private Function CercaIdScadenzaGoogle(ByVal calId As String, ByVal ScadId As String, ByRef idGoogle As String, ByRef DataSync As Date) As Boolean

        Dim StrSql As String
        Dim Comm As SqlCommand
        Dim Rc1 As SqlDataReader

        Try

            StrSql = "SELECT IdScadenzaGmail, DataSincronizzazione FROM GmailSyncTable WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaVelvirexLex=@IdScadenza"

            Comm = New SqlCommand(StrSql, Cn)
            Comm.Parameters.AddWithValue("IdConfigurazione", calId)
            Comm.Parameters.AddWithValue("IdScadenza", ScadId)
            Rc1 = Comm.ExecuteReader

            ' Only the first matching link is read; any further rows are ignored.
            If Rc1.Read Then
                CercaIdScadenzaGoogle = True
                idGoogle = Rc1!IdScadenzaGmail
                DataSync = Rc1!DataSincronizzazione
            Else
                CercaIdScadenzaGoogle = False
            End If

            Rc1.Close()
        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, calId)
            Throw
        End Try



    End Function

    ''' <summary>
    ''' Reverse lookup from a Google event Id to the linked local deadline Id and the last sync
    ''' time. It has the same return and by-reference rules as CercaIdScadenzaGoogle.
    ''' </summary>
    Private Function CercaIdScadenzaVelvirexLex(ByVal calId As String, ByRef ScadId As String, ByVal idGoogle As String, ByRef DataSync As Date) As Boolean

        Dim StrSql As String
        Dim Comm As SqlCommand
        Dim Rc1 As SqlDataReader

        Try

            StrSql = "SELECT IdScadenzaVelvirexLex, DataSincronizzazione FROM GmailSyncTable WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaGmail=@IdGoogle"

            Comm = New SqlCommand(StrSql, Cn)
            Comm.Parameters.AddWithValue("IdConfigurazione", calId)
            ' A Nothing event Id becomes "", so the parameter always carries a value.
            Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = If(idGoogle, "")
            Rc1 = Comm.ExecuteReader

            If Rc1.Read Then
                CercaIdScadenzaVelvirexLex = True
                ScadId = Rc1!IdScadenzaVelvirexLex
                DataSync = Rc1!DataSincronizzazione
            Else
                CercaIdScadenzaVelvirexLex = False
            End If

            Rc1.Close()
        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, calId)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole Scadenze row with the given Id, or Nothing when none exists. It filters on
    ''' neither Eseguita nor studio, so callers check those themselves. Errors are logged and
    ''' rethrown.
    ''' </summary>
    Private Function CercaScadenzaVelvirexLex(ByVal ScadId As String) As DataRow

        Dim StrSql As String
        Dim dtbScadenze As DataTable
        Dim adoScadenza As SqlDataAdapter

        Try

            dtbScadenze = New DataTable

            StrSql = "SELECT * FROM Scadenze WHERE Id=@Id"

            adoScadenza = New SqlDataAdapter(StrSql, Cn)
            adoScadenza.SelectCommand.Parameters.AddWithValue("Id", ScadId)
            adoScadenza.Fill(dtbScadenze)

            ' Id is expected to be unique, so only the first row is returned.
            If dtbScadenze.Rows.Count > 0 Then
                Return dtbScadenze.Rows(0)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, "x")
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Removes one link identified by configuration, local Id and Google Id. Errors are only
    ''' logged, so the caller goes on to insert a replacement link anyway.
    ''' </summary>
    Private Sub CancellaRecordSync(ByVal idConfigurazione As String, ByVal parIdScad As String, ByVal paridGoogle As String)

        Dim strSql As String
        Dim Comm As SqlCommand

        Try

            strSql = "DELETE FROM GmailSyncTable WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaVelvirexLex=@IdScadenza AND IdScadenzaGmail=@IdGoogle"
            Comm = New SqlCommand(strSql, Cn)
            Comm.Parameters.AddWithValue("IdConfigurazione", idConfigurazione)
            Comm.Parameters.AddWithValue("IdScadenza", parIdScad)
            Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = If(paridGoogle, "")
            Comm.ExecuteNonQuery()

        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, idConfigurazione)
        End Try

    End Sub

    ''' <summary>
    ''' Marks a deadline as done. There is no local handler, so any database error propagates to the
    ''' caller's Catch.
    ''' </summary>
    Private Sub DaiEseguita(ByVal ScadId As String)
        Dim StrSql As String
        Dim Comm As SqlCommand

        StrSql = "UPDATE Scadenze SET Eseguita=1 WHERE Id=@Id"
        Comm = New SqlCommand(StrSql, Cn)
        Comm.Parameters.AddWithValue("Id", ScadId)

        Comm.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Turns a date change on Google into a postponed hearing. It copies the old row with the new
    ''' date and time, moves the link to the new row, and marks the old row done.
    ''' </summary>
    Private Sub RinviaUdienza(ByVal IdUdienzaDaRinviare As String, ByVal parEvent As Google.Apis.Calendar.v3.Data.Event, ByVal calRc As SqlDataReader)

        Dim strSql As String
        Dim Comm As SqlCommand
        Dim DataT As Date
        Dim CodData As String
        Dim CodOra As String
        Dim NuovoID As String
        Dim Parte As String

        Try

            Parte = parEvent.Summary

            ' Rebuilds Motivo from the summary format written by AggiornaGoogle, keeping the text
            ' between "UD: " and " ~~". For example, "UD: Hearing ~~ A/B GIUD: C" gives "Hearing".
            ' Without " ~~" the computed length is negative, Mid$ raises, and the Catch logs it.
            Parte = Mid$(Parte, InStr(UCase(Parte), "UD: ") + 4, InStr(UCase(Parte), " ~~") - (InStr(UCase(Parte), "UD: ") + 4))

            DataT = parEvent.Start.DateTime
            ' The date becomes a quoted MM/dd/yyyy literal through Fc. The time is anchored to
            ' 1899-12-30, the base date used for time-only values; for example, 9:05 becomes
            ' '1899-12-30 09:05'.
            CodData = Fc(Format(DataT.Month, "00") & "/" & Format(DataT.Day, "00") & "/" & DataT.Year)
            CodOra = Fc("1899-12-30 " & Format(DataT.Hour, "00") & ":" & Format(DataT.Minute, "00"))

            ' INSERT ... SELECT copies the old row's fields, stores its old Data as
            ' DataProvenienza, and puts the new id into the @ID output parameter through
            ' @@IDENTITY.
            strSql = "INSERT INTO Scadenze (CodStudio, CodPrat, Tipo, Data, DataProvenienza, Ora, Tribunale, Avv, Motivo, Eseguita, Istruzioni, DataUltimaModifica, Giudice, Privato, SedeTrib)"
            strSql = strSql & " SELECT CodStudio, CodPrat, Tipo, " & CodData & ", Data AS DataProvenienza, " & CodOra & ", Tribunale, Avv, @Motivo, 0, Istruzioni, @DataSync, Giudice, Privato, SedeTrib"
            strSql = strSql & " FROM Scadenze WHERE ID=@IdUdienza; SELECT @ID=@@IDENTITY;"

            Comm = New SqlCommand(strSql, Cn)
            Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
            Comm.Parameters.Add("ID", SqlDbType.Int)
            Comm.Parameters("ID").Direction = ParameterDirection.Output
            ' Stamping the new row with Google's updated time makes the next run see local time
            ' equal to sync time, so the change is not sent back.
            Comm.Parameters("DataSync").Value = Date.Parse(parEvent.UpdatedRaw)
            Comm.Parameters.Add("Motivo", SqlDbType.VarChar).Value = If(Parte, "")
            Comm.Parameters.AddWithValue("IdUdienza", IdUdienzaDaRinviare)

            Comm.ExecuteNonQuery()

            ' Reads the output parameter filled by SELECT @ID=@@IDENTITY.
            NuovoID = Comm.Parameters("ID").Value
            ' Repoints the existing link from the old hearing to the new one and stores the same
            ' sync time.
            strSql = "UPDATE GmailSyncTable SET IdScadenzaVelvirexLex=@NuovoID, DataSincronizzazione=@DataSync " &
                        "WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaGmail=@IdGoogle" &
                        " AND IdScadenzaVelvirexLex=@IdUdienza"

            Comm = New SqlCommand(strSql, Cn)
            Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
            Comm.Parameters("DataSync").Value = Date.Parse(parEvent.UpdatedRaw)
            Comm.Parameters.AddWithValue("NuovoID", NuovoID)
            Comm.Parameters.AddWithValue("IdConfigurazione", calRc("Id"))
            Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = parEvent.Id
            Comm.Parameters.AddWithValue("IdUdienza", IdUdienzaDaRinviare)
            Comm.ExecuteNonQuery()

            'ho inserito una nuova, devo eliminare la precedente...
            DaiEseguita(IdUdienzaDaRinviare)

        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, Nn(calRc("Id")))
        End Try


    End Sub

    ''' <summary>
    ''' Applies a Google event to the local table. An insert creates one row for a single-day event,
    ''' or splits a multi-day event into one event and one row per day. An update either rewrites
    ''' the fields or, when the event became all-day or multi-day, drops the link, marks the row
    ''' done and re-inserts the event.
    ''' </summary>
    Private Sub AggiornaVelvirexLex(ByVal Tipo As TipoRichiesta, ByVal parEvent As Google.Apis.Calendar.v3.Data.Event, ByVal parRow As DataRow, ByVal calRc As SqlDataReader)


        Dim Descrizione As String
        Dim Giorno As String
        Dim Ora As String
        Dim OraFinita As String = Nothing
        Dim Comm As SqlCommand
        Dim DateS As Date
        Dim Rimanere As Boolean
        Dim dataRifInterno As Date
        Dim DataF As Date
        Dim IdPerElimina As String
        Dim x As Long
        Dim request As EventsResource.DeleteRequest
        Dim requestRipetuto As EventsResource.InsertRequest
        Dim RemoteEventRip As Google.Apis.Calendar.v3.Data.Event
        Dim queryStr As String
        Try

            Select Case Tipo

                Case TipoRichiesta.Inserimento

                    Descrizione = parEvent.Summary

                    ' All-day events have only Start.Date and End.Date, and the end date is
                    ' exclusive. Subtracting a day and adding 1439 minutes gives 23:59 of the last
                    ' day. For example, start D and end D+2 give D to D+1 23:59.
                    If parEvent.Start.DateTime Is Nothing Then
                        'evento intera giornata
                        DateS = parEvent.Start.Date
                        DataF = parEvent.End.Date

                        DataF = DataF.AddDays(-1)
                        DataF = DataF.AddMinutes(1439)


                    Else
                        DateS = parEvent.Start.DateTime
                        DataF = parEvent.End.DateTime
                    End If
                    ' A single-day event becomes one type-4 row. An all-day single-day event
                    ' therefore gets 00:00 to 23:59.
                    If DateS.Date = DataF.Date Then
                        'Evento di un solo giorno

                        Giorno = Fc(Format(DateS.Month, "00") & "/" & Format(DateS.Day, "00") & "/" & DateS.Year)
                        Ora = Fc("1899-12-30 " & Format(DateS.Hour, "00") & ":" & Format(DateS.Minute, "00"))
                        OraFinita = Fc("1899-12-30 " & Format(DataF.Hour, "00") & ":" & Format(DataF.Minute, "00"))

                        InserisciInVelvirexLex(calRc("id"), calRc("CodStudio"), calRc("PraticaConflitti"), parEvent.Id, Descrizione, Giorno, Ora, OraFinita, Date.Parse(parEvent.UpdatedRaw))
                    Else

                        'Evento su più giorni: lo spezzo in un evento per ogni giorno
                        'Cancello diretamente l'evento da Google e me ne rifou.....
                        IdPerElimina = parEvent.Id

                        ' The loop bound is inclusive, so a span over three calendar days runs
                        ' with x = 0, 1 and 2.
                        For x = 0 To DateDiff(DateInterval.Day, DateS.Date, DataF.Date)
                            dataRifInterno = DateS.AddDays(x)

                            'Serve per reinserire l'evento lato Google i correzione della sequence
                            RemoteEventRip = parEvent
                            ' RemoteEventRip refers to the same Event object as parEvent, so
                            ' clearing its Id and times also changes parEvent. That is why the
                            ' original Id was saved in IdPerElimina before the loop.
                            RemoteEventRip.Id = ""
                            RemoteEventRip.ICalUID = ""
                            RemoteEventRip.Start = New Google.Apis.Calendar.v3.Data.EventDateTime
                            RemoteEventRip.End = New Google.Apis.Calendar.v3.Data.EventDateTime

                            ' The first day runs from the real start to 23:59, the last day from
                            ' 00:00 to the real end, and any middle day from 00:00 to 23:59.
                            If dataRifInterno.Date = DateS.Date Then

                                Giorno = Fc(Format(DateS.Month, "00") & "/" & Format(DateS.Day, "00") & "/" & DateS.Year)
                                Ora = Fc("1899-12-30 " & Format(DateS.Hour, "00") & ":" & Format(DateS.Minute, "00"))
                                OraFinita = Fc("1899-12-30 23:59")

                                RemoteEventRip.Start.DateTime = DateS
                                RemoteEventRip.End.DateTime = DateS.Date.AddMinutes(1439)

                            ElseIf dataRifInterno.Date = DataF.Date Then
                                Giorno = Fc(Format(DataF.Month, "00") & "/" & Format(DataF.Day, "00") & "/" & DataF.Year)
                                Ora = Fc("1899-12-30 00:00")
                                OraFinita = Fc("1899-12-30 " & Format(DataF.Hour, "00") & ":" & Format(DataF.Minute, "00"))

                                RemoteEventRip.Start.DateTime = DataF.Date
                                RemoteEventRip.End.DateTime = DataF
                            Else
                                Giorno = Fc(Format(dataRifInterno.Month, "00") & "/" & Format(dataRifInterno.Day, "00") & "/" & dataRifInterno.Year)
                                Ora = Fc("1899-12-30 00:00")
                                OraFinita = Fc("1899-12-30 23:59")
                                RemoteEventRip.Start.DateTime = dataRifInterno.Date
                                RemoteEventRip.End.DateTime = dataRifInterno.Date.AddMinutes(1439)
                            End If


                            ' Each day is inserted as a separate Google event. The returned event
                            ' supplies the Id and updated time used to link it to its new local
                            ' row.
                            requestRipetuto = calService.Events.Insert(RemoteEventRip, calRc("Calendarid"))
                            requestRipetuto.UserIp = calRc!PIVA
                            RemoteEventRip = requestRipetuto.Execute()

                            InserisciInVelvirexLex(calRc("id"), calRc("CodStudio"), calRc("PraticaConflitti"), RemoteEventRip.Id, Descrizione, Giorno, Ora, OraFinita, Date.Parse(RemoteEventRip.UpdatedRaw))

                        Next

                        ' The original multi-day event is deleted only after every per-day piece
                        ' has been created and linked.
                        request = calService.Events.Delete(calRc("calendarid"), IdPerElimina)
                        request.UserIp = calRc!PIVA
                        request.Execute()
                    End If

                Case TipoRichiesta.Modifica

                    Rimanere = True

                    ' A timed event that became all-day has its link removed here. The row is then
                    ' marked done and the event is re-inserted through the Inserimento branch
                    ' below.
                    If parEvent.Start.DateTime Is Nothing Then
                        'Evento in orario cambiato in evento fullDay, elimino il collegamento e inserisco su VelvirexLex
                        'Diamo per scontato che in questo caso l'evento non sia ripetuto
                        Rimanere = False
                        IdPerElimina = parEvent.Id

                        'Non lo metto dentro una funzione perchè è veramente raro, avvine, su un evento esistente in un sync, che il convertire da FullDay ad orario e viceversa

                        queryStr = "DELETE FROM GmailSyncTable WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaGmail=@IdGoogle"

                        Comm = New SqlCommand(queryStr, Cn)
                        Comm.Parameters.AddWithValue("IdConfigurazione", calRc("id"))
                        Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = IdPerElimina
                        'è inutile, vabbeh lascio comunqua come template
                        Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                        Comm.Parameters("DataSync").Value = Date.Parse(parEvent.UpdatedRaw)
                        Comm.ExecuteNonQuery()

                    Else
                        'Evento in orario rimasto in orario
                        DateS = parEvent.Start.DateTime
                        DataF = parEvent.End.DateTime
                        ' A timed event now spanning several days takes the same path: drop the
                        ' link, mark the row done and re-insert it split by day.
                        If DateS.Date <> DataF.Date Then
                            'Evento su più giorni

                            Rimanere = False
                            IdPerElimina = parEvent.Id
                            'Non lo metto dentro una funzione perchè è veramente raro, avvine, su un evento esistente in un sync, che il convertire da FullDay ad orario e viceversa
                            queryStr = "DELETE FROM GmailSyncTable WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaGmail=@IdGoogle"

                            Comm = New SqlCommand(queryStr, Cn)
                            Comm.Parameters.AddWithValue("IdConfigurazione", calRc("id"))
                            Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = IdPerElimina
                            'è inutile, vabbeh lascio comunqua come template
                            Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                            Comm.Parameters("DataSync").Value = Date.Parse(parEvent.UpdatedRaw)
                            Comm.ExecuteNonQuery()

                        End If
                    End If

                    ' Strips the prefix that AggiornaGoogle added for each type, so Motivo holds
                    ' only the user's text. For example, Tipo 2 "DE: Filing" gives "Filing". Tipo
                    ' 4 keeps the whole summary and also takes the new end time.
                    If Rimanere Then
                        'devo semplicemente aggiornarlo,prendo i dati del DataRow
                        Descrizione = parEvent.Summary
                        Select Case parRow("Tipo")
                            Case 1
                                'Udienza
                                Descrizione = Mid$(Descrizione, InStr(UCase(Descrizione), "UD: ") + 4, InStr(UCase(Descrizione), " ~~") - (InStr(UCase(Descrizione), "UD: ") + 4))
                            Case 2
                                Descrizione = Mid$(Descrizione, InStr(UCase(Descrizione), "DE: ") + 4)
                            Case 3
                                Descrizione = Mid$(Descrizione, InStr(UCase(Descrizione), "SP: ") + 4)
                            Case 4
                                'gestione ora di fine nel caso Imppers
                                DataF = parEvent.End.DateTime
                                OraFinita = Fc("1899-12-30 " & Format(DataF.Hour, "00") & ":" & Format(DataF.Minute, "00"))
                            Case 5
                                Descrizione = Mid$(Descrizione, InStr(UCase(Descrizione), "CANC: ") + 6)
                        End Select

                        DateS = parEvent.Start.DateTime
                        Giorno = Fc(Format(DateS.Month, "00") & "/" & Format(DateS.Day, "00") & "/" & DateS.Year)
                        Ora = Fc("1899-12-30 " & Format(DateS.Hour, "00") & ":" & Format(DateS.Minute, "00"))

                        ' The link and the Scadenze row both receive Google's updated time, so on
                        ' the next run local time, sync time and Google time all compare equal.
                        queryStr = "UPDATE GmailSyncTable SET DataSincronizzazione=@DataSync WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaVelvirexLex=@IdScadenza AND IdScadenzaGmail=@IdGoogle"

                        Comm = New SqlCommand(queryStr, Cn)
                        Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                        Comm.Parameters("DataSync").Value = Date.Parse(parEvent.UpdatedRaw)
                        Comm.Parameters.AddWithValue("IdConfigurazione", calRc("id"))
                        Comm.Parameters.AddWithValue("IdScadenza", parRow("id"))
                        Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = parEvent.Id
                        Comm.ExecuteNonQuery()

                        ' Data and Ora go in as quoted literals built through Fc. OraFinita is
                        ' written only for type-4 rows, the only type whose end time is synced.
                        queryStr = "UPDATE Scadenze SET DataUltimaModifica=@DataSync, Motivo=@Motivo, Data=" & Giorno & ", Ora=" & Ora
                        If parRow.Item("tipo") = 4 Then
                            queryStr = queryStr & ", OraFinita=" & OraFinita
                        End If
                        queryStr = queryStr & " WHERE Id=@Id"

                        Comm = New SqlCommand(queryStr, Cn)
                        Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                        Comm.Parameters("DataSync").Value = Date.Parse(parEvent.UpdatedRaw)
                        Comm.Parameters.Add("Motivo", SqlDbType.VarChar).Value = If(Descrizione, "")
                        Comm.Parameters.AddWithValue("Id", parRow.Item("Id"))
                        Comm.ExecuteNonQuery()

                    Else
                        'La scadenza è data per eseguita e l'evento è inserito come nuovo (se su più giorni lo spezza e lo elimina da Google)
                        DaiEseguita(parRow("Id"))
                        ' Re-enters this method as an insert with no row. That splits the event by
                        ' day when needed and links the new rows.
                        AggiornaVelvirexLex(TipoRichiesta.Inserimento, parEvent, Nothing, calRc)
                    End If
            End Select


        Catch ex As Exception
            ' Errors are logged under the configuration Id and are not passed back to the caller.
            ScriviLog(ex.Message, ex.StackTrace, calRc.Item("id"))
        End Try

    End Sub

    ''' <summary>
    ''' Creates a type-4 deadline from a Google event, then links it in GmailSyncTable with the
    ''' given sync time. Data, Ora and OraFine must already be quoted literals as built by Fc.
    ''' </summary>
    Private Sub InserisciInVelvirexLex(ByVal parIdConfig As String, ByVal parCodStudio As String, ByVal parCodPrat As String, ByVal parIdGoogle As String, ByVal Descrizione As String, ByVal Data As String, ByVal Ora As String, ByVal OraFine As String, ByVal parDataSync As Date)

        Dim strSql As String
        Dim Comm As SqlCommand
        Dim NewId As String

        Try

            'Inserisco
            strSql = "INSERT INTO Scadenze (CodStudio, CodPrat, Tipo, Data, Ora, OraFinita, Avv, Motivo, Eseguita, Istruzioni, DataUltimaModifica, Privato) VALUES"
            ' Eseguita is 0, Istruzioni empty and Privato 0 for every row inserted from Google.
            ' The trailing SELECT returns the new identity through @ID.
            strSql = strSql & "(@CodStudio, @CodPrat, 4, " & Data & ", " & Ora & ", " & OraFine & ", @Avv, @Motivo, 0, '', @DataSync, 0);"
            strSql = strSql & "SELECT @ID=@@IDENTITY;"

            Comm = New SqlCommand(strSql, Cn)
            Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
            Comm.Parameters.Add("Avv", SqlDbType.VarChar)
            Comm.Parameters.Add("ID", SqlDbType.Int)
            Comm.Parameters("ID").Direction = ParameterDirection.Output
            Comm.Parameters("DataSync").Value = parDataSync
            Comm.Parameters.AddWithValue("CodStudio", parCodStudio)
            Comm.Parameters.AddWithValue("CodPrat", parCodPrat)
            Comm.Parameters.Add("Motivo", SqlDbType.VarChar).Value = If(Descrizione, "")
            ' When the studio uses lawyer codes, Avv is copied from the practice's lawyer;
            ' otherwise it is left empty.
            If GestSigle(parCodStudio) Then
                Comm.Parameters("Avv").Value = CercaAvvPrat(parCodStudio, parCodPrat)
            Else
                Comm.Parameters("Avv").Value = ""
            End If
            Comm.ExecuteNonQuery()

            ' Id of the new Scadenze row, used as the local half of the link.
            NewId = Comm.Parameters("ID").Value

            ' The link stores the Google updated time, so later runs see the new row as already in
            ' sync.
            strSql = "INSERT INTO GmailSyncTable (IdConfigurazione, IdScadenzaVelvirexLex, IdScadenzaGmail, DataSincronizzazione) VALUES (@IdConfigurazione,@IdScadenza, @IdGoogle,@DataSync)"

            Comm = New SqlCommand(strSql, Cn)
            Comm.Parameters.AddWithValue("IdConfigurazione", parIdConfig)
            Comm.Parameters.AddWithValue("IdScadenza", NewId)
            Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar)
            Comm.Parameters("IdGoogle").Value = parIdGoogle
            Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
            Comm.Parameters("DataSync").Value = parDataSync
            Comm.ExecuteNonQuery()

        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, parIdConfig)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a Google event from a local row and inserts or updates it. Then it writes Google's
    ''' updated time into both the link and the row's DataUltimaModifica. Summary prefixes depend on
    ''' type ("UD: ", "DE: ", "SP: ", "CANC: ", none for type 4), and AggiornaVelvirexLex and
    ''' RinviaUdienza strip them again.
    ''' </summary>
    Private Sub AggiornaGoogle(ByVal Tipo As TipoRichiesta, ByVal idGoogle As String, ByVal parRow As DataRow, ByVal calRc As SqlDataReader, ByVal myRemindersData_Vuoto As Google.Apis.Calendar.v3.Data.Event.RemindersData, ByVal myRemindersData_PopUp As Google.Apis.Calendar.v3.Data.Event.RemindersData, ByVal updSequence As Long)

        Dim myEvent As Google.Apis.Calendar.v3.Data.Event
        Dim requestInsert As EventsResource.InsertRequest
        Dim requestUpdate As EventsResource.UpdateRequest
        Dim Descrizione As String
        Dim Summary As String = Nothing
        Dim Location As String = Nothing
        Dim Comm As SqlCommand
        Dim queryStr As String

        Try

            myEvent = New Google.Apis.Calendar.v3.Data.Event

            ' The description starts with the type name and then adds per-type details. Nn turns
            ' null columns into empty text.
            Descrizione = "Tipo: " & Nn(parRow.Item("Tipo")) & " - " & Nn(parRow.Item("Descrizione")) & vbCrLf & vbCrLf

            'Dettagli Costanti
            Select Case parRow("Tipo")
                Case 1
                    If GestSigle(parRow("CodStudio")) Then
                        Descrizione = Descrizione & "Avv: " & Nn(parRow!Avv) & vbCrLf
                    End If
                    Descrizione = Descrizione & "Pratica: " & Nn(parRow!CodPrat) & "  -  ( " & Nn(parRow!Parte) & " / " & Nn(parRow!ControParte) & " )" & vbCrLf
                    Descrizione = Descrizione & "Giudice: " & Nn(parRow!Giudice) & vbCrLf & vbCrLf
                    Descrizione = Descrizione & "Istruzioni: " & Nn(parRow!Istruzioni) & vbCrLf & vbCrLf
                    Descrizione = Descrizione & "Provenienza: " & Nn(parRow!DataProvenienza) & vbCrLf & vbCrLf
                    Descrizione = Descrizione & "Numero RG: " & Nn(parRow!NumeroRG) & vbCrLf
                    Descrizione = Descrizione & "Numero GIP: " & Nn(parRow!NumeroGIP) & vbCrLf
                    Descrizione = Descrizione & "Avvocati controparte: 1) " & Nn(parRow!AvvContro1) & "   2) " & Nn(parRow!AvvContro2) & vbCrLf & vbCrLf

                    ' The " ~~ " marker ends the hearing's motive and is what RinviaUdienza and
                    ' AggiornaVelvirexLex look for when reading it back.
                    Summary = "UD: " & Nn(parRow!Motivo) & " ~~ " & Trim$(Nn(parRow!Parte)) & "/" & Trim$(Nn(parRow!ControParte)) & " GIUD: " & Trim$(Nn(parRow!Giudice))
                    Location = Nn(parRow!Organo) & " SEDE: " & Nn(parRow!SedeTrib)

                Case 2
                    If GestSigle(parRow("CodStudio")) Then
                        Descrizione = Descrizione & "Avv: " & Nn(parRow!Avv) & vbCrLf
                    End If
                    Descrizione = Descrizione & "Pratica: " & Nn(parRow!CodPrat) & "  -  ( " & Nn(parRow!Parte) & " / " & Nn(parRow!ControParte) & " )" & vbCrLf
                    Descrizione = Descrizione & "Giudice: " & Nn(parRow!Giudice) & vbCrLf
                    Descrizione = Descrizione & "Numero RG: " & Nn(parRow!NumeroRG) & vbCrLf

                    Summary = "DE: " & Nn(parRow!Motivo)
                    Location = Nn(parRow!Cancelleria)

                Case 3
                    If GestSigle(parRow("CodStudio")) Then
                        Descrizione = Descrizione & "Avv: " & Nn(parRow!Avv) & vbCrLf
                    End If
                    Descrizione = Descrizione & "Pratica: " & Nn(parRow!CodPrat) & "  -  ( " & Nn(parRow!Parte) & " / " & Nn(parRow!ControParte) & " )" & vbCrLf
                    Descrizione = Descrizione & "Giudice: " & Nn(parRow!Giudice) & vbCrLf
                    Descrizione = Descrizione & "Numero RG: " & Nn(parRow!NumeroRG) & vbCrLf

                    Summary = "SP: " & Nn(parRow!Motivo)
                    Location = Nn(parRow!Cancelleria)
                Case 4 'imp pers
                    If GestSigle(parRow("CodStudio")) Then
                        Descrizione = Descrizione & "Avv: " & Nn(parRow!Avv) & vbCrLf
                    End If
                    Descrizione = Descrizione & "Pratica: " & Nn(parRow!CodPrat) & "  -  ( " & Nn(parRow!Parte) & " / " & Nn(parRow!ControParte) & " )" & vbCrLf
                    Descrizione = Descrizione & "Numero RG: " & Nn(parRow!NumeroRG) & vbCrLf

                    Summary = Nn(parRow!Motivo)

                    Location = ""
                Case 5 'Cancelleria
                    If GestSigle(parRow("CodStudio")) Then
                        Descrizione = Descrizione & "Avv: " & Nn(parRow!Avv) & vbCrLf
                    End If
                    Descrizione = Descrizione & "Pratica: " & Nn(parRow!CodPrat) & "  -  ( " & Nn(parRow!Parte) & " / " & Nn(parRow!ControParte) & " )" & vbCrLf
                    Descrizione = Descrizione & "Giudice: " & Nn(parRow!Giudice) & vbCrLf & vbCrLf
                    Descrizione = Descrizione & "Numero RG: " & Nn(parRow!NumeroRG) & vbCrLf
                    Descrizione = Descrizione & "Numero GIP: " & Nn(parRow!NumeroGIP) & vbCrLf
                    Descrizione = Descrizione & "Avvocati controparte: 1) " & Nn(parRow!AvvContro1) & "   2) " & Nn(parRow!AvvContro2) & vbCrLf

                    Summary = "CANC: " & Nn(parRow!Motivo)

                    'Qui la location è di cancelleria
                    Location = Nn(parRow!Organo)

            End Select

            myEvent.Start = New Google.Apis.Calendar.v3.Data.EventDateTime
            ' Start combines the row's date with its time text. Nd substitutes a fixed early date
            ' when Data is null.
            myEvent.Start.DateTime = CDate(Nd(parRow!Data) & " " & Nn(parRow!Ora))

            myEvent.End = New Google.Apis.Calendar.v3.Data.EventDateTime


            ' Only type-4 rows carry an end time. If OraFinita is earlier than Ora the two are
            ' swapped so start precedes end; for example, Ora 15:00 and OraFinita 14:00 give
            ' 14:00–15:00. Every other type gets a zero-length event at Ora.
            If parRow.Item("Tipo") = 4 Then
                'Imposto l'ora di fine
                If parRow!OraFinita >= parRow!Ora Then
                    myEvent.End.DateTime = CDate(Nd(parRow!Data) & " " & Nn(parRow!OraFinita))
                Else
                    myEvent.Start.DateTime = CDate(Nd(parRow!Data) & " " & Nn(parRow!OraFinita))
                    myEvent.End.DateTime = CDate(Nd(parRow!Data) & " " & Nn(parRow!Ora))
                End If
            Else
                myEvent.End.DateTime = CDate(Nd(parRow!Data) & " " & Nn(parRow!Ora))
            End If


            ' The configuration's Reminder flag chooses between a popup at start time and no
            ' reminders.
            If calRc!Reminder Then
                'InserisciPopUp
                myEvent.Reminders = myRemindersData_PopUp
            Else
                myEvent.Reminders = myRemindersData_Vuoto
            End If

            myEvent.Location = Location
            myEvent.Description = Descrizione
            myEvent.Summary = Summary
            Select Case Tipo
                Case TipoRichiesta.Inserimento

                    requestInsert = calService.Events.Insert(myEvent, calRc("Calendarid"))
                    requestInsert.UserIp = calRc!PIVA

                    ' The created event returned by Google supplies the new Id and updated time
                    ' stored in the link.
                    myEvent = requestInsert.Execute()
                    queryStr = "INSERT INTO GmailSyncTable (IdConfigurazione, IdScadenzaVelvirexLex, IdScadenzaGmail, DataSincronizzazione) VALUES (@IdConfigurazione,@IdScadenza, @IdGoogle, @DataSync)"
                    Comm = New SqlCommand(queryStr, Cn)
                    Comm.Parameters.AddWithValue("IdConfigurazione", calRc!id)
                    Comm.Parameters.AddWithValue("IdScadenza", parRow!id)
                    Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar)
                    Comm.Parameters("IdGoogle").Value = myEvent.Id

                    Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                    Comm.Parameters("DataSync").Value = Date.Parse(myEvent.UpdatedRaw)

                    Comm.ExecuteNonQuery()

                    ' Giving the local row the same instant as the link makes the next run see
                    ' local time equal to sync time.
                    queryStr = "UPDATE Scadenze SET DataUltimaModifica=@DataSync WHERE Id=@Id"
                    Comm = New SqlCommand(queryStr, Cn)

                    Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                    Comm.Parameters("DataSync").Value = Date.Parse(myEvent.UpdatedRaw)
                    Comm.Parameters.AddWithValue("Id", parRow("Id"))
                    Comm.ExecuteNonQuery()


                Case TipoRichiesta.Modifica
                    myEvent.Sequence = updSequence 'Questa credo serva per sapere qual è l'ultima modifica tra gli eventi strutturati

                    ' Update replaces the whole event, so fields not set on myEvent above are not
                    ' kept from the remote copy.
                    requestUpdate = calService.Events.Update(myEvent, calRc!CalendarId, idGoogle)

                    requestUpdate.UserIp = calRc!PIVA
                    myEvent = requestUpdate.Execute()


                    queryStr = "UPDATE GmailSyncTable SET DataSincronizzazione=@DataSync WHERE IdConfigurazione=@IdConfigurazione AND IdScadenzaVelvirexLex=@IdScadenza AND IdScadenzaGmail=@IdGoogle"

                    Comm = New SqlCommand(queryStr, Cn)

                    Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                    Comm.Parameters("DataSync").Value = Date.Parse(myEvent.UpdatedRaw)
                    Comm.Parameters.AddWithValue("IdConfigurazione", calRc("id"))
                    Comm.Parameters.AddWithValue("IdScadenza", parRow("id"))
                    ' A Nothing Google Id becomes "" so the parameter always has a value.
                    Comm.Parameters.Add("IdGoogle", SqlDbType.VarChar).Value = If(idGoogle, "")

                    Comm.ExecuteNonQuery()


                    queryStr = "UPDATE Scadenze SET DataUltimaModifica=@DataSync WHERE Id=@Id"
                    Comm = New SqlCommand(queryStr, Cn)

                    Comm.Parameters.Add("DataSync", SqlDbType.DateTime)
                    Comm.Parameters("DataSync").Value = Date.Parse(myEvent.UpdatedRaw)
                    Comm.Parameters.AddWithValue("Id", parRow("Id"))
                    Comm.ExecuteNonQuery()

            End Select

        Catch ex As Exception
            ' Errors are logged under the configuration Id; the caller continues with its next
            ' deadline.
            ScriviLog(ex.Message, ex.StackTrace, calRc!id)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the lawyer code of a practice. If there is no row, reading the column raises, the
    ''' error is logged and the function returns Nothing. Finally closes the reader in every case.
    ''' </summary>
    Private Function CercaAvvPrat(ByVal parCodStudio As String, ByVal parCodPrat As String) As String

        Dim strSql As String
        Dim myComm As SqlCommand
        Dim Rc1 As SqlDataReader

        Try

            strSql = "SELECT Avvocato FROM AnaPrat WHERE CodStudio=@CodStudio AND Codice=@CodPrat"

            myComm = New SqlCommand(strSql, Cn)
            myComm.Parameters.AddWithValue("CodStudio", parCodStudio)
            myComm.Parameters.AddWithValue("CodPrat", parCodPrat)
            Rc1 = myComm.ExecuteReader

            Rc1.Read()
            CercaAvvPrat = Nn(Rc1!Avvocato)

        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, "x")
        Finally
            If Rc1 IsNot Nothing Then Rc1.Close()
        End Try

    End Function

    ''' <summary>
    ''' True when the studio's TestSigle setting is "X" in any case. It runs one query per call. A
    ''' missing row raises, is logged, and leaves the default False.
    ''' </summary>
    Private Function GestSigle(ByVal parCodStudio As String) As Boolean

        Dim strSql As String
        Dim myComm As SqlCommand
        Dim Rc1 As SqlDataReader

        Try

            strSql = "SELECT TestSigle FROM Paragenerali WHERE CodStudio=@CodStudio"

            myComm = New SqlCommand(strSql, Cn)
            myComm.Parameters.AddWithValue("CodStudio", parCodStudio)
            Rc1 = myComm.ExecuteReader

            Rc1.Read()
            ' Nn makes a null setting compare as "" and so return False.
            If Nn(Rc1!TestSigle).ToUpper = "X" Then
                GestSigle = True
            Else
                GestSigle = False
            End If

        Catch ex As Exception
            ScriviLog(ex.Message, ex.StackTrace, "x")
        Finally
            If Rc1 IsNot Nothing Then Rc1.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT for open deadlines of one studio, limited to the enabled types, the date
    ''' window and, when lawyer codes are used, the configured codes. The newest modifications come
    ''' first.
    ''' </summary>
    Private Function CreaSql(ByVal parRc As SqlDataReader) As String
        Dim TutteLeScadenze As Boolean
        Dim strSql As String
        Dim SigleCorrette() As String
        Dim x As Long
        Try


            strSql = "SELECT Scadenze.Id, Scadenze.CodStudio, Scadenze.Tipo, TipiScadenze.Descrizione, Scadenze.Avv, "
            strSql = strSql & " Scadenze.CodPrat, Parti.Parte, ControParti.ControParte, Giudice.Giudice, Scadenze.Istruzioni, Scadenze.DataProvenienza, "
            strSql = strSql & " AnaPrat.NumeroRG, AnaPrat.NumeroGIP, AnaPrat.AvvContro1, AnaPrat.AvvContro2, Scadenze.Data, Scadenze.Ora, Scadenze.OraFinita, "
            ' Users without the VediMotPrivati permission see a private row's motive only when its
            ' Avv equals their own code (@InseritaDa); otherwise it is blanked. The caller always
            ' supplies @InseritaDa.
            If Abilitazioni.myAbilitazioniAgenda(Cn, parRc!CodStudio, parRc!InseritaDa).VediMotPrivati Then
                strSql = strSql & " Scadenze.Motivo, "
            Else
                strSql = strSql & " CASE Scadenze.Privato WHEN 1 THEN (CASE Scadenze.Avv WHEN @InseritaDa THEN Scadenze.Motivo ELSE '' END) ELSE Scadenze.Motivo END AS Motivo,"
            End If
            strSql = strSql & " OrganiGiud.Organo, Scadenze.DataUltimaModifica,"
            strSql = strSql & " OrganiGiud_1.Organo AS Cancelleria, Scadenze.SedeTrib FROM"
            ' Nested right and left outer joins attach the deadline type, judge, court, practice,
            ' registry office, parties and counterparties to each deadline row.
            strSql = strSql & " TipiScadenze RIGHT OUTER JOIN"
            strSql = strSql & " Giudice RIGHT OUTER JOIN"
            strSql = strSql & " Scadenze ON Giudice.Codice = Scadenze.Giudice ON TipiScadenze.Codice = Scadenze.Tipo LEFT OUTER JOIN"
            strSql = strSql & " OrganiGiud ON Scadenze.Tribunale = OrganiGiud.Codice LEFT OUTER JOIN"
            strSql = strSql & " OrganiGiud OrganiGiud_1 RIGHT OUTER JOIN"
            strSql = strSql & " AnaPrat ON OrganiGiud_1.Codice = AnaPrat.Cancelleria LEFT OUTER JOIN"
            strSql = strSql & " LinkerControParti LEFT OUTER JOIN"
            strSql = strSql & " ControParti ON LinkerControParti.CodStudio = ControParti.CodStudio AND"
            strSql = strSql & " LinkerControParti.CodControParte = ControParti.Codice ON AnaPrat.Codice = LinkerControParti.CodPrat AND"
            strSql = strSql & " AnaPrat.CodStudio = LinkerControParti.CodStudio LEFT OUTER JOIN"
            strSql = strSql & " LinkerParti LEFT OUTER JOIN"
            strSql = strSql & " Parti ON LinkerParti.CodStudio = Parti.CodStudio AND LinkerParti.CodParte = Parti.Codice ON"
            strSql = strSql & " AnaPrat.CodStudio = LinkerParti.CodStudio AND AnaPrat.Codice = LinkerParti.CodPrat ON"
            strSql = strSql & " Scadenze.CodStudio = AnaPrat.CodStudio And Scadenze.CodPrat = AnaPrat.Codice"
            ' The IdRiga=1 conditions keep only the first linked party and counterparty of a
            ' practice. Because they sit in the WHERE clause, rows where those outer joins found
            ' nothing are excluded.
            strSql = strSql & " WHERE Scadenze.Eseguita=0 AND LinkerParti.IdRiga=1 AND LinkerControParti.IdRiga=1"

            strSql = strSql & " AND Scadenze.CodStudio=@CodStudio AND "

            'Inseriesce una riga per tipo di scadenza richiesta

            TutteLeScadenze = True

            ' Adds one Tipo test per enabled flag, joined with OR. TutteLeScadenze is True until
            ' the first test is written, so only later tests get the OR. For example, Udienze and
            ' ImpPers give "( Scadenze.Tipo=1 OR Scadenze.Tipo=4 )".
            strSql = strSql & "("

            If parRc!Udienze Then
                strSql = strSql & " Scadenze.Tipo=1 "
                TutteLeScadenze = False
            End If
            If parRc!DateEsame Then
                If TutteLeScadenze Then
                    TutteLeScadenze = False
                    strSql = strSql & " Scadenze.Tipo=2 "
                Else
                    strSql = strSql & " OR Scadenze.Tipo=2 "
                End If
            End If

            If parRc!ScadPer Then
                If TutteLeScadenze Then
                    TutteLeScadenze = False
                    strSql = strSql & " Scadenze.Tipo=3 "
                Else
                    strSql = strSql & " OR Scadenze.Tipo=3 "
                End If

            End If

            If parRc!ImpPers Then
                If TutteLeScadenze Then
                    TutteLeScadenze = False
                    strSql = strSql & " Scadenze.Tipo=4 "
                Else
                    strSql = strSql & " OR Scadenze.Tipo=4 "
                End If
            End If

            If parRc!Cancellerie Then
                If TutteLeScadenze Then
                    TutteLeScadenze = False
                    strSql = strSql & " Scadenze.Tipo=5 "
                Else
                    strSql = strSql & " OR Scadenze.Tipo=5 "
                End If
            End If

            strSql = strSql & ")"

            ' The configured codes are upper-cased, split on commas and quoted one by one through
            ' Fc. For example, "ab,cd" gives IN ('AB','CD'). Spaces around the commas are kept
            ' inside the quotes.
            If GestSigle(parRc!CodStudio) Then
                'Inserisce una riga per ogni sigla
                SigleCorrette = Split(UCase(parRc!SigleDaSincronizzare), ",")

                For x = 0 To SigleCorrette.Count - 1
                    SigleCorrette(x) = Fc(SigleCorrette(x))
                Next

                strSql = strSql & " AND upper(Scadenze.Avv) IN (" & Join(SigleCorrette, ",") & ")"
            End If

            ' @DallaData and @AllaData are filled by the caller with the same window used for the
            ' Google listing.
            strSql = strSql & " AND Scadenze.Data BETWEEN @DallaData AND @AllaData"

            strSql = strSql & " ORDER BY Scadenze.DataUltimaModifica DESC"

            CreaSql = strSql


        Catch ex As Exception
            ' On error the failure is logged and the function returns Nothing.
            ScriviLog(ex.Message, ex.StackTrace, "x")
        End Try

    End Function

    ''' <summary>
    ''' Makes a SQL string literal by doubling each single quote and wrapping the result in quotes.
    ''' For example, l'atto becomes 'l''atto'.
    ''' </summary>
    Public Function Fc(ByVal St As String) As String

        'Da una stringa ritorna una stringa con aggiunti gli apici per memorizzare correttamente nel DB

        Dim StringaDaRitornare As String

        ' InStr returns the position of the first quote, so any non-zero value counts as True.
        If InStr(St, "'") Then
            StringaDaRitornare = Replace(St, "'", "''")
        Else
            StringaDaRitornare = St
        End If

        Fc = "'" & StringaDaRitornare & "'"

    End Function

    ''' <summary>
    ''' Converts a database value to Date, returning a fixed early date for DBNull.
    ''' </summary>
    Public Function Nd(ByVal Campo) As Date

        'Rimanda una data valida o data minima relativa a condizioni non corrette su Campo
        If IsDBNull(Campo) Then
            Nd = #1/1/1900#
        Else
            Nd = CDate(Campo)
        End If

    End Function

    ''' <summary>
    ''' Converts a database value to String, returning "" for DBNull.
    ''' </summary>
    Public Function Nn(ByVal Campo) As String

        'Rimanda una stringa nulla anziche' "Is Null" per evitare sottoposizione di stringhe con "is Null" nel DB
        If IsDBNull(Campo) Then
            Nn = ""
        Else
            Nn = Campo
        End If

    End Function

    ''' <summary>
    ''' Returns 0 for DBNull and otherwise passes the value through unchanged.
    ''' </summary>
    Public Function Nnum(ByVal Campo As Object) As Object

        If IsDBNull(Campo) Then
            Nnum = 0
        Else
            Nnum = Campo
        End If

    End Function

    ''' <summary>
    ''' Returns False for DBNull and otherwise converts the value with CBool.
    ''' </summary>
    Public Function Nbool(ByVal Campo) As Boolean

        If IsDBNull(Campo) Then
            Nbool = False
        Else
            Nbool = CBool(Campo)
        End If

    End Function

    ''' <summary>
    ''' Writes one Application event log entry holding the configuration Id, the message and the
    ''' trace. The program's event source is created the first time it is missing, which needs
    ''' administrative rights.
    ''' </summary>
    Public Sub ScriviLog(ByVal parMessage As String, ByVal parTrace As String, ByVal parIdConfig As String)

        Dim strEvento As String
        Dim myLogEvent As New EventLog
        'Controllo esistenza applicazione nel registro di sistema.  se non la trova la crea.
        strEvento = "Configurazione: " & parIdConfig & vbCrLf & parMessage & vbCrLf & parTrace & vbCrLf & vbCrLf

        If Not EventLog.SourceExists("IxriLia") Then
            Call EventLog.CreateEventSource("IxriLia", "Application")
        End If

        myLogEvent.Source = "IxriLia"
        'scrivo il log
        myLogEvent.WriteEntry(strEvento)
    End Sub
End Module
