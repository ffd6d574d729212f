' Stand-in for Google.Apis.Calendar.v3 (not served by NuGet): the Calendar v3 JSON resources GmailSyncModule uses.
Imports System.Globalization
Imports Google.Apis.Requests
Imports Newtonsoft.Json

Namespace Google.Apis.Calendar.v3.Data

    ''' <summary>
    ''' Only these fields are kept; the library's Event also has attendees, organizer, creator,
    ''' colorId, htmlLink, visibility and more, which Json.NET drops here when reading.
    ''' </summary>
    Public Class [Event]
        Implements IDirectResponseSchema

        <JsonProperty("id")> Public Property Id As String
        <JsonProperty("iCalUID")> Public Property ICalUID As String
        <JsonProperty("status")> Public Property Status As String
        <JsonProperty("summary")> Public Property Summary As String
        <JsonProperty("description")> Public Property Description As String
        <JsonProperty("location")> Public Property Location As String
        <JsonProperty("start")> Public Property Start As EventDateTime
        <JsonProperty("end")> Public Property [End] As EventDateTime
        <JsonProperty("reminders")> Public Property Reminders As RemindersData
        <JsonProperty("sequence")> Public Property Sequence As Integer?
        <JsonProperty("updated")> Public Property UpdatedRaw As String
        <JsonProperty("recurrence")> Public Property Recurrence As IList(Of String)
        <JsonProperty("recurringEventId")> Public Property RecurringEventId As String
        <JsonProperty("etag")> Public Property ETag As String Implements IDirectResponseSchema.ETag

        Public Class RemindersData
            <JsonProperty("useDefault")> Public Property UseDefault As Boolean?
            <JsonProperty("overrides")> Public Property [Overrides] As IList(Of EventReminder)
        End Class
    End Class

    Public Class EventDateTime
        <JsonProperty("date")> Public Property [Date] As String
        <JsonProperty("dateTime")> Public Property DateTimeRaw As String
        <JsonProperty("timeZone")> Public Property TimeZone As String

        ' Reads as local time; a local or unspecified value is written with the local offset.
        <JsonIgnore> Public Property DateTime As Date?
            Get
                If String.IsNullOrEmpty(DateTimeRaw) Then Return Nothing
                Return DateTimeOffset.Parse(DateTimeRaw, CultureInfo.InvariantCulture).LocalDateTime
            End Get
            Set(value As Date?)
                DateTimeRaw = ToRfc3339(value)
            End Set
        End Property

        Friend Shared Function ToRfc3339(d As Date?) As String
            If d Is Nothing Then Return Nothing
            Dim v = d.Value
            If v.Kind = DateTimeKind.Unspecified Then v = Date.SpecifyKind(v, DateTimeKind.Local)
            Return New DateTimeOffset(v).ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class EventReminder
        <JsonProperty("method")> Public Property Method As String
        <JsonProperty("minutes")> Public Property Minutes As Integer?
    End Class

    ''' <summary>
    ''' Only items, the two tokens and etag are kept, while the library's Events also carries
    ''' summary, timeZone, updated and defaultReminders.
    ''' </summary>
    Public Class Events
        Implements IDirectResponseSchema

        <JsonProperty("items")> Public Property Items As IList(Of [Event])
        <JsonProperty("nextPageToken")> Public Property NextPageToken As String
        <JsonProperty("nextSyncToken")> Public Property NextSyncToken As String
        <JsonProperty("etag")> Public Property ETag As String Implements IDirectResponseSchema.ETag
    End Class

End Namespace
