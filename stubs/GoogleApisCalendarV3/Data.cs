// Stand-in for the Google.Apis.Calendar.v3.Data classes (package not served): the Calendar v3 resources
// with the fields 004 reads and writes, under their REST names.
using Google.Apis.Requests;
using Newtonsoft.Json;

namespace Google.Apis.Calendar.v3.Data
{
    public abstract class CalendarData : IDirectResponseSchema
    {
        [JsonProperty("etag")]
        public virtual string? ETag { get; set; }
    }

    /// <summary>
    /// Unlike the package's EventDateTime, this class has no date or timeZone field, so an all-day
    /// event's start reads back as null.
    /// </summary>
    public class EventDateTime
    {
        [JsonProperty("dateTime")]
        public string? DateTimeRaw { get; set; }

        [JsonIgnore]
        public DateTimeOffset? DateTimeDateTimeOffset
        {
            get => DateTimeRaw == null ? null : DateTimeOffset.Parse(DateTimeRaw, System.Globalization.CultureInfo.InvariantCulture);
            set => DateTimeRaw = value?.ToString("o");
        }
    }

    public class EventAttendee
    {
        [JsonProperty("email")]
        public string? Email { get; set; }
    }

    public class Event : CalendarData
    {
        [JsonProperty("id")] public string? Id { get; set; }
        [JsonProperty("summary")] public string? Summary { get; set; }
        [JsonProperty("description")] public string? Description { get; set; }
        [JsonProperty("start")] public EventDateTime? Start { get; set; }
        [JsonProperty("end")] public EventDateTime? End { get; set; }
        [JsonProperty("attendees")] public IList<EventAttendee>? Attendees { get; set; }
        [JsonProperty("reminders")] public RemindersData? Reminders { get; set; }
        [JsonProperty("htmlLink")] public string? HtmlLink { get; set; }

        public class RemindersData
        {
            [JsonProperty("useDefault")] public bool? UseDefault { get; set; }
        }
    }

    public class Events : CalendarData
    {
        /// <summary>
        /// The package's Events also has nextPageToken, but this stub drops it, so a caller sees
        /// only the first page.
        /// </summary>
        [JsonProperty("items")] public IList<Event> Items { get; set; } = new List<Event>();
    }

    public class FreeBusyRequestItem
    {
        [JsonProperty("id")] public string? Id { get; set; }
    }

    public class FreeBusyRequest
    {
        [JsonProperty("timeMin")] public string? TimeMinRaw { get; set; }
        [JsonProperty("timeMax")] public string? TimeMaxRaw { get; set; }
        [JsonProperty("items")] public IList<FreeBusyRequestItem>? Items { get; set; }

        [JsonIgnore]
        public DateTimeOffset? TimeMinDateTimeOffset { get => Parse(TimeMinRaw); set => TimeMinRaw = value?.ToString("o"); }
        [JsonIgnore]
        public DateTimeOffset? TimeMaxDateTimeOffset { get => Parse(TimeMaxRaw); set => TimeMaxRaw = value?.ToString("o"); }

        internal static DateTimeOffset? Parse(string? raw) =>
            raw == null ? null : DateTimeOffset.Parse(raw, System.Globalization.CultureInfo.InvariantCulture);
    }

    public class TimePeriod
    {
        [JsonProperty("start")] public string? StartRaw { get; set; }
        [JsonProperty("end")] public string? EndRaw { get; set; }

        [JsonIgnore] public DateTimeOffset? StartDateTimeOffset => FreeBusyRequest.Parse(StartRaw);
        [JsonIgnore] public DateTimeOffset? EndDateTimeOffset => FreeBusyRequest.Parse(EndRaw);
    }

    public class FreeBusyCalendar
    {
        /// <summary>
        /// The package's FreeBusyCalendar also carries an errors list, so here a calendar the query
        /// could not read shows only an empty busy list.
        /// </summary>
        [JsonProperty("busy")] public IList<TimePeriod> Busy { get; set; } = new List<TimePeriod>();
    }

    public class FreeBusyResponse : CalendarData
    {
        [JsonProperty("calendars")]
        public IDictionary<string, FreeBusyCalendar> Calendars { get; set; } = new Dictionary<string, FreeBusyCalendar>();
    }
}
