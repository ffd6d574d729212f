' Stand-in for the Google Calendar v3 server: events of any calendar held in memory, on loopback.
' Usage: dotnet CalendarServer.dll PORT TOKEN  (serves http://127.0.0.1:PORT/calendar/v3/; the calendars' time zone is the local one)
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes

Module CalendarServer
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ReadOnly Cals As New Dictionary(Of String, Dictionary(Of String, JsonObject))
    ReadOnly Opt As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    Sub Main(args As String())
        Dim l As New HttpListener
        l.Prefixes.Add($"http://127.0.0.1:{args(0)}/calendar/v3/")
        l.Start()
        Console.WriteLine($"Listening on http://127.0.0.1:{args(0)}/calendar/v3/")
        Do
            Dim c = l.GetContext()
            Try
                Dim code = 200, res As JsonNode = Nothing
                Try
                    ' Only the one token given on the command line is accepted, whereas Google
                    ' accepts any valid OAuth token for the account.
                    If c.Request.Headers("Authorization") <> "Bearer " & args(1) Then
                        code = 401 : res = Err(401, "authError", "Invalid Credentials")
                    Else
                        Handle(c.Request, code, res)
                    End If
                Catch ex As GoneException
                    code = 410 : res = Err(410, "fullSyncRequired", "Sync token is no longer valid, a full sync is required.")
                Catch ex As Exception
                    code = 400 : res = Err(400, "invalid", ex.Message)
                End Try
                Console.WriteLine($"{c.Request.HttpMethod} {c.Request.RawUrl} -> {code}")
                c.Response.StatusCode = code
                If res IsNot Nothing Then
                    Dim b = Encoding.UTF8.GetBytes(res.ToJsonString(Opt))
                    c.Response.ContentType = "application/json; charset=UTF-8"
                    c.Response.OutputStream.Write(b, 0, b.Length)
                End If
                c.Response.Close()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    Function Err(code As Integer, reason As String, msg As String) As JsonNode
        Return JsonNode.Parse($"{{""error"":{{""errors"":[{{""domain"":""global"",""reason"":""{reason}"",""message"":{JsonValue.Create(msg).ToJsonString()}}}],""code"":{code},""message"":{JsonValue.Create(msg).ToJsonString()}}}}}")
    End Function

    Sub Handle(rq As HttpListenerRequest, ByRef code As Integer, ByRef res As JsonNode)
        Dim seg = rq.Url.AbsolutePath.Substring(13).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        If seg.Length < 3 OrElse seg(0) <> "calendars" OrElse seg(2) <> "events" Then code = 404 : res = Err(404, "notFound", "Not Found") : Return
        ' An unknown calendar id is created empty on first use, where Google answers 404 notFound.
        If Not Cals.ContainsKey(seg(1)) Then Cals(seg(1)) = New Dictionary(Of String, JsonObject)
        Dim cal = Cals(seg(1)), q = rq.QueryString, now = Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Inv)
        Dim body As JsonObject = Nothing
        If rq.HasEntityBody Then
            Dim st = If(rq.Headers("Content-Encoding") = "gzip", New GZipStream(rq.InputStream, CompressionMode.Decompress), rq.InputStream)
            body = JsonNode.Parse(New StreamReader(st, Encoding.UTF8).ReadToEnd()).AsObject()
        End If
        If seg.Length = 3 AndAlso rq.HttpMethod = "GET" Then
            res = List(cal, q)
        ElseIf seg.Length = 3 AndAlso rq.HttpMethod = "POST" Then
            Dim id = S(body, "id")
            If id = "" Then id = Guid.NewGuid().ToString("N")
            If cal.ContainsKey(id) Then code = 409 : res = Err(409, "duplicate", "The requested identifier already exists.") : Return
            body("id") = id
            If S(body, "iCalUID") = "" Then body("iCalUID") = id & "@google.com"
            body.Remove("recurringEventId") : body.Remove("originalStartTime")
            body("kind") = "calendar#event" : body("status") = "confirmed" : body("created") = now : body("updated") = now
            If body("sequence") Is Nothing Then body("sequence") = 0
            cal(id) = body
            res = body
        Else
            Dim ev = Find(cal, seg(3))
            If ev Is Nothing Then code = 404 : res = Err(404, "notFound", "Not Found") : Return
            Select Case rq.HttpMethod
                Case "GET"
                    res = ev
                Case "PUT"
                    For Each k In {"id", "iCalUID", "created", "recurringEventId", "originalStartTime", "sequence"}
                        If k = "sequence" AndAlso body(k) IsNot Nothing Then Continue For
                        body(k) = ev(k)?.DeepClone()
                    Next
                    If S(body, "status") = "" Then body("status") = "confirmed"
                    body("kind") = "calendar#event" : body("updated") = now
                    cal(seg(3)) = body
                    res = body
                Case "DELETE"
                    If S(ev, "status") = "cancelled" Then code = 410 : res = Err(410, "deleted", "Resource has been deleted") : Return
                    ev = ev.DeepClone().AsObject()
                    ev("status") = "cancelled" : ev("updated") = now
                    cal(seg(3)) = ev
                    code = 204
                Case Else
                    code = 405 : res = Err(405, "httpMethodNotAllowed", "Method Not Allowed")
            End Select
        End If
        If res IsNot Nothing Then res = res.DeepClone()
    End Sub

    Function S(o As JsonNode, k As String) As String
        Return If(o?(k)?.ToString(), "")
    End Function

    ' A stored event, or an instance of a stored recurring event (id masterId_time).
    Function Find(cal As Dictionary(Of String, JsonObject), id As String) As JsonObject
        If cal.ContainsKey(id) Then Return cal(id)
        Dim i = id.LastIndexOf("_"c)
        If i < 1 OrElse Not cal.ContainsKey(id.Substring(0, i)) Then Return Nothing
        Return Expand(cal(id.Substring(0, i))).FirstOrDefault(Function(x) S(x, "id") = id)
    End Function

    Function List(cal As Dictionary(Of String, JsonObject), q As Specialized.NameValueCollection) As JsonNode
        Dim one = q("singleEvents") = "true", sync = q("syncToken"), items As New List(Of JsonObject)
        For Each e In cal.Values
            If Not one Then
                items.Add(e)
            ElseIf e("recurrence") IsNot Nothing Then
                items.AddRange(Expand(e).Select(Function(x) If(cal.ContainsKey(S(x, "id")), cal(S(x, "id")), x)))
            ElseIf Not cal.ContainsKey(S(e, "recurringEventId")) Then
                items.Add(e)
            End If
        Next
        If Not String.IsNullOrEmpty(sync) Then
            Dim t As Long
            If Not sync.StartsWith("s") OrElse Not Long.TryParse(sync.Substring(1), t) Then Throw New GoneException()
            items = items.Where(Function(x) Date.Parse(S(x, "updated"), Inv, DateTimeStyles.AdjustToUniversal).Ticks >= t).ToList()
        Else
            If q("showDeleted") <> "true" Then items = items.Where(Function(x) S(x, "status") <> "cancelled").ToList()
            Dim tMin = Tq(q("timeMin"), DateTimeOffset.MinValue), tMax = Tq(q("timeMax"), DateTimeOffset.MaxValue)
            items = items.Where(Function(x) If(x("recurrence") Is Nothing, New List(Of JsonObject) From {x}, Expand(x)).Any(
                Function(y) Tm(If(y("end"), y("start"))) > tMin AndAlso Tm(y("start")) < tMax)).ToList()
        End If
        Dim from = If(q("pageToken") Is Nothing, 0, CInt(q("pageToken"))), max = If(q("maxResults") Is Nothing, 250, CInt(q("maxResults")))
        Dim r As New JsonObject From {{"kind", "calendar#events"}, {"timeZone", TimeZoneInfo.Local.Id},
            {"items", New JsonArray(items.Skip(from).Take(max).Select(Function(x) x.DeepClone()).ToArray())}}
        ' Page and sync tokens are readable here, a plain offset and s followed by UTC ticks one
        ' second back, where Google's are opaque strings.
        If from + max < items.Count Then r("nextPageToken") = (from + max).ToString() Else r("nextSyncToken") = "s" & Date.UtcNow.AddSeconds(-1).Ticks
        Return r
    End Function

    Function Tq(v As String, d As DateTimeOffset) As DateTimeOffset
        Return If(v Is Nothing, d, DateTimeOffset.Parse(v.Replace(" "c, "+"c), Inv))
    End Function

    Function Tm(d As JsonNode) As DateTimeOffset
        If d("dateTime") IsNot Nothing Then Return DateTimeOffset.Parse(S(d, "dateTime"), Inv)
        Dim x = Date.ParseExact(S(d, "date"), "yyyy-MM-dd", Inv)
        Return New DateTimeOffset(x, TimeZoneInfo.Local.GetUtcOffset(x))
    End Function

    ' Instances of a master with RRULE FREQ=DAILY|WEEKLY, INTERVAL, COUNT or UNTIL, in its time zone.
    Function Expand(m As JsonObject) As List(Of JsonObject)
        Dim r As New List(Of JsonObject), rule = m("recurrence").AsArray().Select(Function(x) x.ToString()).FirstOrDefault(Function(x) x.StartsWith("RRULE:"))
        If rule Is Nothing Then Return r
        Dim p = rule.Substring(6).Split(";"c).Select(Function(x) x.Split("="c)).ToDictionary(Function(x) x(0), Function(x) x(1))
        ' Any FREQ other than WEEKLY steps one day, so a MONTHLY or YEARLY rule, which Google
        ' expands by month or year, repeats daily here.
        Dim stp = If(p("FREQ") = "WEEKLY", 7, 1) * If(p.ContainsKey("INTERVAL"), CInt(p("INTERVAL")), 1)
        Dim allDay = m("start")("date") IsNot Nothing, s0 = Tm(m("start")), dur = Tm(If(m("end"), m("start"))) - s0
        Dim tz = If(S(m("start"), "timeZone") = "", TimeZoneInfo.Local, TimeZoneInfo.FindSystemTimeZoneById(S(m("start"), "timeZone")))
        Dim l0 = TimeZoneInfo.ConvertTime(s0, tz).DateTime
        For n = 0 To If(p.ContainsKey("COUNT"), CInt(p("COUNT")), 1000) - 1
            Dim l = l0.AddDays(n * stp), st = New DateTimeOffset(l, tz.GetUtcOffset(l))
            Dim key = If(allDay, l.ToString("yyyyMMdd", Inv), st.UtcDateTime.ToString("yyyyMMdd'T'HHmmss'Z'", Inv))
            If p.ContainsKey("UNTIL") AndAlso String.CompareOrdinal(key, 0, p("UNTIL"), 0, Math.Min(key.Length, p("UNTIL").Length)) > 0 Then Exit For
            Dim c = m.DeepClone().AsObject()
            c.Remove("recurrence")
            c("id") = S(m, "id") & "_" & key : c("recurringEventId") = S(m, "id")
            c("start") = At(m("start"), st, allDay) : c("originalStartTime") = At(m("start"), st, allDay) : c("end") = At(If(m("end"), m("start")), st + dur, allDay)
            r.Add(c)
        Next
        Return r
    End Function

    Function At(src As JsonNode, t As DateTimeOffset, allDay As Boolean) As JsonNode
        Dim o = src.DeepClone()
        If allDay Then o("date") = t.ToString("yyyy-MM-dd", Inv) Else o("dateTime") = t.ToString("yyyy-MM-dd'T'HH:mm:sszzz", Inv)
        Return o
    End Function

    Class GoneException
        Inherits Exception
    End Class
End Module
