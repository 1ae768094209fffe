Imports GarlaLix.General.Models.Mail
Imports GarlaLix.General.Models.Mail.Message
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
''' <summary>
''' Adds the fields the service returns on top of EventCreate, which holds the fields that are sent.
''' </summary>
Public Class [Event]
    Inherits EventCreate

    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("organizer")>
    Public Property Organizer As Recipient
    <JsonProperty("owner")>
    Public Property Owner As EmailAddress
    <JsonProperty("bodyPreview")>
    Public Property BodyPreview As String
    <JsonProperty("webLink")>
    Public Property WebLink As String
    <JsonProperty("type")>
    Public Property Type As String
    <JsonProperty("onlineMeetingUrl")>
    Public Property OnlineMeetingUrl As String
    <JsonProperty("changeKey")>
    Public Property ChangeKey As String
    <JsonProperty("createdDateTime")>
    Public Property CreatedDateTime As Date?
    <JsonProperty("lastModifiedDateTime")>
    Public Property LastModifiedDateTime As Date?

    <JsonProperty("@removed")>
    Public Property Removed As RemovedInfo

    ''' <summary>
    ''' Is only returned when the OnlineMeetingProvider = "teamsForBusiness"
    ''' </summary>
    <JsonProperty("onlineMeeting")>
    Public Property OnlineMeeting As OnlineMeeting

    Public Overrides Function ToString() As String
        ' Checked first because a removed item may have no Start or End, which would throw below.
        If Not Removed Is Nothing Then Return "Removed"
        ' Throws when Start or End is Nothing.
        Return $"{Subject} ({Start.DateTime} - {[End].DateTime})"
    End Function
End Class
Public Class RemovedInfo
    <JsonProperty("reason")>
    Public Property Reason As String
End Class
''' <summary>
''' Nullable types let an unset value be told apart from false or 0.
''' </summary>
Public Class EventCreate
    ''' <summary>
    ''' Is only used in the logic
    ''' </summary>
    <JsonIgnore>
    Public Property RequestID As String

    <JsonProperty("subject")>
    Public Property Subject As String
    <JsonProperty("body")>
    Public Property Body As ItemBody
    <JsonProperty("importance")>
    Public Property Importance As String
    <JsonProperty("sensitivity")>
    Public Property Sensitivity As String
    ''' <summary>
    ''' The date, time, and time zone that the event starts.
    ''' By default, the start time is in UTC.
    ''' </summary>
    <JsonProperty("start")>
    Public Property Start As DateTimeTimeZone
    ''' <summary>
    ''' The date, time, and time zone that the event ends.
    ''' By default, the end time is in UTC.
    ''' </summary>
    <JsonProperty("end")>
    Public Property [End] As DateTimeTimeZone
    <JsonProperty("location")>
    Public Property Location As Location
    <JsonProperty("locations")>
    Public Property Locations As List(Of Location)
    <JsonProperty("hasAttachments")>
    Public Property HasAttachments As Boolean?
    ''' <summary>
    ''' JsonIgnore keeps attachments out of the event JSON, so they are never sent or read with the
    ''' event itself.
    ''' </summary>
    <JsonIgnore>
    Public Property Attachments As List(Of MessageAttachment)
    <JsonProperty("isOnlineMeeting")>
    Public Property IsOnlineMeeting As Boolean?

    ''' <summary>
    ''' Only used when IsOnlineMeeting is true
    ''' </summary>
    <JsonProperty("onlineMeetingProvider")>
    Public Property OnlineMeetingProvider As String

    <JsonProperty("attendees")>
    Public Property Attendees As List(Of Attendee)
    <JsonProperty("isAllDay")>
    Public Property IsAllDay As Boolean?
    <JsonProperty("isCancelled")>
    Public Property IsCancelled As Boolean?
    <JsonProperty("isOrganizer")>
    Public Property IsOrganizer As Boolean?
    <JsonProperty("responseRequested")>
    Public Property ResponseRequested As Boolean?
    <JsonProperty("responseStatus")>
    Public Property ResponseStatus As ResponseStatus

    ''' <summary>
    ''' This is what shows in the user agenda
    ''' </summary>
    <JsonProperty("showAs")>
    Public Property ShowAs As String

    ''' <summary>
    ''' The recurrence pattern for this event
    ''' </summary>
    <JsonProperty("recurrence")>
    Public Property Recurrence As PatternedRecurrence

    ''' <summary>
    ''' Is only set when meeting is an Occurrence or Exception (and not the SeriesMaster)
    ''' </summary>
    <JsonProperty("seriesMasterId")>
    Public Property SeriesMasterId As String

    ''' <summary>
    ''' A calendar identifier that is the same for all attendees of an event.
    ''' This ID is different from the Calendar item ID that is used in Outlook.
    ''' </summary>
    <JsonProperty("iCalUId")>
    Public Property ICalUId As String

    ''' <summary>
    ''' Set the number of minutes before the event start time that the reminder alert occurs.
    ''' </summary>
    <JsonProperty("reminderMinutesBeforeStart")>
    Public Property ReminderMinutesBeforeStart As Integer?

    ''' <summary>
    ''' Set to true if the reminder is set for an event.
    ''' </summary>
    <JsonProperty("isReminderOn")>
    Public Property IsReminderOn As Boolean?

    <JsonProperty("categories")>
    Public Property Categories As List(Of String)

    Public Overrides Function ToString() As String
        ' Throws when Start or End is Nothing.
        Return $"{Subject} ({Start.DateTime} - {[End].DateTime})"
    End Function
End Class
End Namespace
