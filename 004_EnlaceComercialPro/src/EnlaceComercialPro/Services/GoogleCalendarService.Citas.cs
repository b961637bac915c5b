/*
 * Wraps one Google Calendar, chosen by configuration, for three jobs: creating an appointment
 * event, listing events in a time range, and working out which 30-minute slots of a 9:00–18:00 day
 * are still free. The credentials are read once in the constructor and shared by all three
 * methods. Each call still builds its own service-account credential and CalendarService, so
 * nothing is kept between calls. Creating an event logs and rethrows a failure, while the two read
 * methods log it and hand back an empty list, so their callers get no data instead of an
 * exception.
 */
using Google.Apis.Auth.OAuth2;
using Google.Apis.Calendar.v3;
using Google.Apis.Calendar.v3.Data;
using Google.Apis.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services
{
    public class GoogleCalendarService : IGoogleCalendarService
    {
        private readonly IConfiguration _config;
        private readonly ILogger<GoogleCalendarService> _logger;
        private readonly string _serviceAccountEmail;
        private readonly string _privateKey;
        private readonly string _calendarId;

        public GoogleCalendarService(IConfiguration config, ILogger<GoogleCalendarService> logger)
        {
            _config = config;
            _logger = logger;

            // An empty email or key is kept as "" rather than null, and CrearCitaAsync checks for
            // that and refuses to run.
            _serviceAccountEmail = _config["Google:ServiceAccountEmail"] ?? "";
            _privateKey = _config["Google:PrivateKey"] ?? "";
            // Falls back to "primary", the calendar that belongs to the authenticated account
            // itself.
            _calendarId = _config["Google:CalendarId"] ?? "primary";
        }

        public async Task<string> CrearCitaAsync(
                string summary,
                string description,
                DateTime start,
                DateTime end,
                IEnumerable<string>? emailsInvitados = null)
        {
            try
            {
                if (string.IsNullOrEmpty(_serviceAccountEmail) || string.IsNullOrEmpty(_privateKey))
                {
                    throw new Exception("Configuración de Google Calendar incompleta.");
                }

                string[] scopes = { CalendarService.Scope.Calendar };
                
                // Procesar llave privada para manejar saltos de línea literales
                string formattedKey = _privateKey.Trim().Trim('"').Replace("\\n", "\n");
                
                // The credential is limited to the full Calendar scope, and FromPrivateKey parses
                // the key text, which needs the real line breaks restored on the line above.
                var credential = new ServiceAccountCredential(new ServiceAccountCredential.Initializer(_serviceAccountEmail)
                {
                    Scopes = scopes
                }.FromPrivateKey(formattedKey));

                var service = new CalendarService(new BaseClientService.Initializer()
                {
                    HttpClientInitializer = credential,
                    ApplicationName = "EnlaceComercialPro"
                });

                // Each DateTime converts implicitly to DateTimeOffset: a Utc value gets a zero
                // offset, and a Local or Unspecified value gets the server's local offset.
                var newEvent = new Event()
                {
                    Summary = summary,
                    Description = description,
                    Start = new EventDateTime() { DateTimeDateTimeOffset = start },
                    End = new EventDateTime() { DateTimeDateTimeOffset = end },
                    Reminders = new Event.RemindersData() { UseDefault = true }
                };

                // Blank addresses are skipped and the rest are trimmed, with duplicates passed
                // through as given; the attendee list is set only if at least one address remains,
                // so a null, empty or all-blank input creates an event without attendees.
                if (emailsInvitados != null)
                {
                    var attendees = new List<EventAttendee>();
                    foreach (var email in emailsInvitados)
                    {
                        if (!string.IsNullOrWhiteSpace(email))
                        {
                            attendees.Add(new EventAttendee { Email = email.Trim() });
                        }
                    }
                    if (attendees.Count > 0)
                    {
                        newEvent.Attendees = attendees;
                    }
                }

                var request = service.Events.Insert(newEvent, _calendarId);
                // With None, the API sends no invitation or update emails to the attendees.
                request.SendUpdates = EventsResource.InsertRequest.SendUpdatesEnum.None;
                var createdEvent = await request.ExecuteAsync();

                _logger.LogInformation("Cita creada exitosamente: {Link}", createdEvent.HtmlLink);
                // The caller receives the event's browser link (HtmlLink), not its id.
                return createdEvent.HtmlLink;
            }
            catch (Exception ex)
            {
                // Only the message is logged, and `throw;` rethrows the same exception with its
                // original stack.
                _logger.LogError("Error al crear cita en Google Calendar: {Message}", ex.Message);
                throw;
            }
        }

        public async Task<IEnumerable<Event>> GetEventosProximosAsync(DateTime inicio, DateTime fin)
        {
            try
            {
                string formattedKey = _privateKey.Trim().Trim('"').Replace("\\n", "\n");
                var credential = new ServiceAccountCredential(new ServiceAccountCredential.Initializer(_serviceAccountEmail)
                {
                    Scopes = new[] { CalendarService.Scope.Calendar }
                }.FromPrivateKey(formattedKey));

                var service = new CalendarService(new BaseClientService.Initializer()
                {
                    HttpClientInitializer = credential,
                    ApplicationName = "EnlaceComercialPro"
                });

                var request = service.Events.List(_calendarId);
                request.TimeMinDateTimeOffset = inicio;
                request.TimeMaxDateTimeOffset = fin;
                request.ShowDeleted = false;
                // SingleEvents expands recurring events into separate instances, which the API
                // requires before it allows ordering by start time.
                request.SingleEvents = true;
                request.OrderBy = EventsResource.ListRequest.OrderByEnum.StartTime;
                // Only this one page is read, so at most 250 events come back even if the range
                // holds more.
                request.MaxResults = 250;

                var events = await request.ExecuteAsync();
                return events.Items;
            }
            catch (Exception ex)
            {
                _logger.LogError("Error al obtener citas en Google Calendar: {Message}", ex.Message);
                // A failure gives the same empty result as a range with no events.
                return new List<Event>();
            }
        }

        public async Task<List<string>> GetTiemposDisponiblesAsync(DateTime fecha)
        {
            var disponibles = new List<string>();
            
            try 
            {
                // Horario comercial asumido: 9:00 a 18:00
                var laborStart = fecha.Date.AddHours(9);
                var laborEnd = fecha.Date.AddHours(18);

                // Si la fecha es de hoy, no mostrar horarios que ya pasaron
                if (laborStart < DateTime.Now)
                {
                    laborStart = DateTime.Now;
                    // Avanzar al siguiente múltiplo de 30 min
                    int remainder = laborStart.Minute % 30;
                    // Rounds up to the next half hour and drops the seconds: 10:47:20 has
                    // remainder 17, so it becomes 11:00:20 and then 11:00:00; an exact 10:30:05
                    // has remainder 0 and jumps to 11:00:00.
                    laborStart = laborStart.AddMinutes(30 - remainder).AddSeconds(-laborStart.Second);
                }

                // A past date also ends here, because its start is moved to now, which lies after
                // that day's 18:00.
                if (laborStart >= laborEnd) return disponibles; // Ya pasó el horario de hoy

                string formattedKey = _privateKey.Trim().Trim('"').Replace("\\n", "\n");
                var credential = new ServiceAccountCredential(new ServiceAccountCredential.Initializer(_serviceAccountEmail)
                {
                    Scopes = new[] { CalendarService.Scope.Calendar }
                }.FromPrivateKey(formattedKey));

                var service = new CalendarService(new BaseClientService.Initializer()
                {
                    HttpClientInitializer = credential,
                    ApplicationName = "EnlaceComercialPro"
                });

                // Busy time is queried for the whole 9:00–18:00 window, even when the start was
                // moved forward; slots before the new start are never generated, so the extra data
                // does no harm.
                var requesteBody = new FreeBusyRequest
                {
                    TimeMinDateTimeOffset = fecha.Date.AddHours(9),
                    TimeMaxDateTimeOffset = fecha.Date.AddHours(18),
                    Items = new List<FreeBusyRequestItem> { new FreeBusyRequestItem { Id = _calendarId } }
                };

                var freeBusyResponse = await service.Freebusy.Query(requesteBody).ExecuteAsync();
                
                // If the response lacks this calendar, no periods count as busy and every slot is
                // reported free.
                IList<TimePeriod> busyPeriods = freeBusyResponse.Calendars.ContainsKey(_calendarId) 
                    ? freeBusyResponse.Calendars[_calendarId].Busy 
                    : new List<TimePeriod>();

                // Generar intervalos de 30 min iterando por la jornada
                for (var current = laborStart; current.AddMinutes(30) <= laborEnd; current = current.AddMinutes(30))
                {
                    // The loop keeps only slots that end by 18:00, so the last one starts at
                    // 17:30; starting from 11:00 it checks 11:00, 11:30, … 17:30.
                    var slotEnd = current.AddMinutes(30);
                    bool isBusy = false;

                    foreach (var busy in busyPeriods)
                    {
                        // Overlap condition: (start1 < end2) and (end1 > start2)
                        var busyStart = busy.StartDateTimeOffset?.LocalDateTime ?? DateTime.MinValue;
                        // A missing bound becomes MinValue or MaxValue, which makes that side
                        // unbounded. LocalDateTime converts both bounds to server time so they
                        // compare with the local slot times. For example, busy 10:15–10:45 blocks
                        // the 10:00 and 10:30 slots, while busy 10:30–11:00 leaves 10:00 free
                        // because the comparisons are strict.
                        var busyEnd = busy.EndDateTimeOffset?.LocalDateTime ?? DateTime.MaxValue;

                        if (current < busyEnd && slotEnd > busyStart)
                        {
                            isBusy = true;
                            break;
                        }
                    }

                    if (!isBusy)
                    {
                        // The slot start is added in 24-hour form, such as "14:30".
                        disponibles.Add(current.ToString("HH:mm"));
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged but not rethrown, and whatever was gathered so far is
                // returned.
                _logger.LogError(ex, "Error calculando GetTiemposDisponiblesAsync");
            }

            return disponibles;
        }

    }
}
