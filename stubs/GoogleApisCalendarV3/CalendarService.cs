// Stand-in for the Google.Apis.Calendar.v3 package (not served): the Calendar v3 REST calls that 004's
// GoogleCalendarService makes (events insert and list, freeBusy query), on top of Google.Apis' request layer.
using Google.Apis.Calendar.v3.Data;
using Google.Apis.Discovery;
using Google.Apis.Requests;
using Google.Apis.Services;
using Google.Apis.Util;

namespace Google.Apis.Calendar.v3
{
    public class CalendarService : BaseClientService
    {
        /// <summary>
        /// The package's Scope class defines several scopes, but only the full calendar scope
        /// exists here.
        /// </summary>
        public static class Scope
        {
            public const string Calendar = "https://www.googleapis.com/auth/calendar";
        }

        public CalendarService(Initializer initializer) : base(initializer)
        {
            Events = new EventsResource(this);
            Freebusy = new FreebusyResource(this);
        }

        public EventsResource Events { get; }
        public FreebusyResource Freebusy { get; }

        public override string Name => "calendar";
        public override string BaseUri => "https://www.googleapis.com/calendar/v3/";
        public override string BasePath => "calendar/v3/";
        public override IList<string> Features => Array.Empty<string>();
    }

    /// <summary>
    /// Unlike the package's CalendarBaseServiceRequest, this base declares none of the standard
    /// parameters such as fields, key, quotaUser or prettyPrint.
    /// </summary>
    public abstract class CalendarRequest<T> : ClientServiceRequest<T>
    {
        protected CalendarRequest(IClientService service) : base(service) { }

        protected void Add(string name, string type, bool required = false) =>
            RequestParameters.Add(name, new Parameter { Name = name, IsRequired = required, ParameterType = type });
    }

    public class EventsResource
    {
        private readonly IClientService _service;
        public EventsResource(IClientService service) => _service = service;

        public InsertRequest Insert(Event body, string calendarId) => new(_service, body, calendarId);
        public ListRequest List(string calendarId) => new(_service, calendarId);

        public class InsertRequest : CalendarRequest<Event>
        {
            private readonly Event _body;

            public InsertRequest(IClientService service, Event body, string calendarId) : base(service)
            {
                _body = body;
                CalendarId = calendarId;
                InitParameters();
            }

            public enum SendUpdatesEnum
            {
                [StringValue("all")] All,
                [StringValue("externalOnly")] ExternalOnly,
                [StringValue("none")] None,
            }

            [RequestParameter("calendarId", RequestParameterType.Path)]
            public string CalendarId { get; }

            [RequestParameter("sendUpdates", RequestParameterType.Query)]
            public SendUpdatesEnum? SendUpdates { get; set; }

            public override string MethodName => "insert";
            public override string HttpMethod => "POST";
            public override string RestPath => "calendars/{calendarId}/events";
            protected override object GetBody() => _body;

            /// <summary>
            /// Only calendarId and sendUpdates are registered here, while the package's insert
            /// request also accepts conferenceDataVersion, maxAttendees and supportsAttachments.
            /// </summary>
            protected override void InitParameters()
            {
                base.InitParameters();
                Add("calendarId", "path", true);
                Add("sendUpdates", "query");
            }
        }

        public class ListRequest : CalendarRequest<Events>
        {
            public ListRequest(IClientService service, string calendarId) : base(service)
            {
                CalendarId = calendarId;
                InitParameters();
            }

            public enum OrderByEnum
            {
                [StringValue("startTime")] StartTime,
                [StringValue("updated")] Updated,
            }

            [RequestParameter("calendarId", RequestParameterType.Path)]
            public string CalendarId { get; }

            [RequestParameter("timeMin", RequestParameterType.Query)]
            public string? TimeMin => TimeMinDateTimeOffset?.ToString("o");
            public DateTimeOffset? TimeMinDateTimeOffset { get; set; }

            [RequestParameter("timeMax", RequestParameterType.Query)]
            public string? TimeMax => TimeMaxDateTimeOffset?.ToString("o");
            public DateTimeOffset? TimeMaxDateTimeOffset { get; set; }

            [RequestParameter("showDeleted", RequestParameterType.Query)]
            public bool? ShowDeleted { get; set; }

            [RequestParameter("singleEvents", RequestParameterType.Query)]
            public bool? SingleEvents { get; set; }

            [RequestParameter("orderBy", RequestParameterType.Query)]
            public OrderByEnum? OrderBy { get; set; }

            [RequestParameter("maxResults", RequestParameterType.Query)]
            public int? MaxResults { get; set; }

            public override string MethodName => "list";
            public override string HttpMethod => "GET";
            public override string RestPath => "calendars/{calendarId}/events";

            /// <summary>
            /// The package's list request also accepts pageToken, q, timeZone, syncToken and
            /// others, so with this stub no page past the first can be requested.
            /// </summary>
            protected override void InitParameters()
            {
                base.InitParameters();
                Add("calendarId", "path", true);
                foreach (var q in new[] { "timeMin", "timeMax", "showDeleted", "singleEvents", "orderBy", "maxResults" })
                    Add(q, "query");
            }
        }
    }

    public class FreebusyResource
    {
        private readonly IClientService _service;
        public FreebusyResource(IClientService service) => _service = service;

        public QueryRequest Query(FreeBusyRequest body) => new(_service, body);

        public class QueryRequest : CalendarRequest<FreeBusyResponse>
        {
            private readonly FreeBusyRequest _body;

            public QueryRequest(IClientService service, FreeBusyRequest body) : base(service)
            {
                _body = body;
                InitParameters();
            }

            public override string MethodName => "query";
            public override string HttpMethod => "POST";
            public override string RestPath => "freeBusy";
            protected override object GetBody() => _body;
        }
    }
}
