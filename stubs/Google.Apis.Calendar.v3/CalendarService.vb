' Stand-in for Google.Apis.Calendar.v3 (not served by NuGet): the service and the events requests GmailSyncModule calls.
Imports Google.Apis.Discovery
Imports Google.Apis.Requests
Imports Google.Apis.Services
Imports Google.Apis.Util

Namespace Google.Apis.Calendar.v3

    Public Class CalendarService
        Inherits BaseClientService

        Public Class Scope
            Public Const Calendar As String = "https://www.googleapis.com/auth/calendar"
        End Class

        Public Sub New(initializer As Initializer)
            MyBase.New(initializer)
            Events = New EventsResource(Me)
        End Sub

        Public ReadOnly Property Events As EventsResource

        Public Overrides ReadOnly Property Name As String
            Get
                Return "calendar"
            End Get
        End Property

        ' GOOGLE_CALENDAR_BASE_URI (e.g. http://127.0.0.1:8085/calendar/v3/) points the service at another server.
        Public Overrides ReadOnly Property BaseUri As String
            Get
                Dim u = Environment.GetEnvironmentVariable("GOOGLE_CALENDAR_BASE_URI")
                If String.IsNullOrEmpty(u) Then u = If(BaseUriOverride, "https://www.googleapis.com/calendar/v3/")
                Return If(u.EndsWith("/"), u, u & "/")
            End Get
        End Property

        Public Overrides ReadOnly Property BasePath As String
            Get
                Return "calendar/v3/"
            End Get
        End Property

        Public Overrides ReadOnly Property Features As IList(Of String)
            Get
                Return New String() {}
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only list, get, insert, update and delete are offered here, whereas the library's
    ''' EventsResource also has import, instances, move, patch, quickAdd and watch.
    ''' </summary>
    Public Class EventsResource
        Private ReadOnly s As IClientService

        Public Sub New(service As IClientService)
            s = service
        End Sub

        Public Function List(calendarId As String) As ListRequest
            Return New ListRequest(s, calendarId)
        End Function

        Public Function [Get](calendarId As String, eventId As String) As GetRequest
            Return New GetRequest(s, calendarId, eventId)
        End Function

        Public Function Insert(body As Data.Event, calendarId As String) As InsertRequest
            Return New InsertRequest(s, body, calendarId)
        End Function

        Public Function Update(body As Data.Event, calendarId As String, eventId As String) As UpdateRequest
            Return New UpdateRequest(s, body, calendarId, eventId)
        End Function

        Public Function Delete(calendarId As String, eventId As String) As DeleteRequest
            Return New DeleteRequest(s, calendarId, eventId)
        End Function

        Public MustInherit Class EventsRequest(Of T)
            Inherits ClientServiceRequest(Of T)
            Private ReadOnly m, p, h As String, b As Data.Event

            Protected Sub New(service As IClientService, method As String, http As String, calendarId As String, eventId As String, body As Data.Event)
                MyBase.New(service)
                m = method : h = http : b = body
                p = "calendars/{calendarId}/events" & If(eventId Is Nothing, "", "/{eventId}")
                Me.CalendarId = calendarId
                Me.EventId = eventId
                InitParameters()
            End Sub

            <RequestParameter("calendarId", RequestParameterType.Path)>
            Public Property CalendarId As String
            <RequestParameter("eventId", RequestParameterType.Path)>
            Public Property EventId As String
            <RequestParameter("userIp", RequestParameterType.Query)>
            Public Property UserIp As String

            Public Overrides ReadOnly Property MethodName As String
                Get
                    Return m
                End Get
            End Property

            Public Overrides ReadOnly Property RestPath As String
                Get
                    Return p
                End Get
            End Property

            Public Overrides ReadOnly Property HttpMethod As String
                Get
                    Return h
                End Get
            End Property

            Protected Overrides Function GetBody() As Object
                Return b
            End Function

            ''' <summary>
            ''' Only calendarId, eventId and userIp are registered here, while the library's
            ''' calendar requests also accept alt, fields, key, oauth_token, prettyPrint and
            ''' quotaUser.
            ''' </summary>
            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                Add("calendarId", "path", True)
                If EventId IsNot Nothing Then Add("eventId", "path", True)
                Add("userIp", "query", False)
            End Sub

            Protected Sub Add(name As String, type As String, required As Boolean)
                RequestParameters.Add(name, New Parameter With {.Name = name, .ParameterType = type, .IsRequired = required})
            End Sub
        End Class

        Public Class ListRequest
            Inherits EventsRequest(Of Data.Events)

            Public Sub New(service As IClientService, calendarId As String)
                MyBase.New(service, "list", "GET", calendarId, Nothing, Nothing)
            End Sub

            <RequestParameter("maxResults", RequestParameterType.Query)>
            Public Property MaxResults As Integer?
            <RequestParameter("pageToken", RequestParameterType.Query)>
            Public Property PageToken As String
            <RequestParameter("showDeleted", RequestParameterType.Query)>
            Public Property ShowDeleted As Boolean?
            <RequestParameter("singleEvents", RequestParameterType.Query)>
            Public Property SingleEvents As Boolean?
            <RequestParameter("syncToken", RequestParameterType.Query)>
            Public Property SyncToken As String
            Public Property TimeMin As Date?
            Public Property TimeMax As Date?

            <RequestParameter("timeMin", RequestParameterType.Query)>
            Public ReadOnly Property TimeMinRaw As String
                Get
                    Return Data.EventDateTime.ToRfc3339(TimeMin)
                End Get
            End Property

            <RequestParameter("timeMax", RequestParameterType.Query)>
            Public ReadOnly Property TimeMaxRaw As String
                Get
                    Return Data.EventDateTime.ToRfc3339(TimeMax)
                End Get
            End Property

            ''' <summary>
            ''' Only these seven query options exist in this stub, while the library's list request
            ''' also has options such as q, orderBy, timeZone, updatedMin and iCalUID.
            ''' </summary>
            Protected Overrides Sub InitParameters()
                MyBase.InitParameters()
                For Each n In {"maxResults", "pageToken", "showDeleted", "singleEvents", "syncToken", "timeMin", "timeMax"}
                    Add(n, "query", False)
                Next
            End Sub
        End Class

        Public Class GetRequest
            Inherits EventsRequest(Of Data.Event)

            Public Sub New(service As IClientService, calendarId As String, eventId As String)
                MyBase.New(service, "get", "GET", calendarId, eventId, Nothing)
            End Sub
        End Class

        ''' <summary>
        ''' Insert and update here take no query options of their own, unlike the library's
        ''' versions, which accept sendUpdates, conferenceDataVersion and others.
        ''' </summary>
        Public Class InsertRequest
            Inherits EventsRequest(Of Data.Event)

            Public Sub New(service As IClientService, body As Data.Event, calendarId As String)
                MyBase.New(service, "insert", "POST", calendarId, Nothing, body)
            End Sub
        End Class

        Public Class UpdateRequest
            Inherits EventsRequest(Of Data.Event)

            Public Sub New(service As IClientService, body As Data.Event, calendarId As String, eventId As String)
                MyBase.New(service, "update", "PUT", calendarId, eventId, body)
            End Sub
        End Class

        Public Class DeleteRequest
            Inherits EventsRequest(Of String)

            Public Sub New(service As IClientService, calendarId As String, eventId As String)
                MyBase.New(service, "delete", "DELETE", calendarId, eventId, Nothing)
            End Sub
        End Class
    End Class

End Namespace
