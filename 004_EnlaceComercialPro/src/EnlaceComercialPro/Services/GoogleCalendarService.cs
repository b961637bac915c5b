/*
 * Connects to one Google Calendar with a service-account key read from configuration, and offers
 * three operations: inserting an event with optional guests, listing single events in a range, and
 * computing free 45-minute start times for a day. Each public method builds its own credential and
 * CalendarService from the stored email and key, so no client is shared between calls and no call
 * order is required. Creating an event logs and rethrows errors, while the two read methods log
 * and return an empty list instead.
 */
using Google.Apis.Auth.OAuth2;
using Google.Apis.Calendar.v3;
using Google.Apis.Calendar.v3.Data;
using Google.Apis.Services;
using System.Diagnostics.CodeAnalysis;

namespace EnlaceComercialPro.Services
{
    public class GoogleCalendarService : IGoogleCalendarService
    {
        private readonly IConfiguration _config;
        private readonly ILogger<GoogleCalendarService> _logger;

        // Leemos las claves desde la configuración
        private readonly string _googleEmail;
        private readonly string _googlePrivateKey;
        private readonly string _googleCalendarId;

        public GoogleCalendarService(IConfiguration config, ILogger<GoogleCalendarService> logger)
        {
            _config = config;
            _logger = logger;

            // Missing settings become empty strings. Only CrearCitaAsync checks for that before
            // building a credential; the other methods use the values as read.
            _googleEmail = _config[nsj.dltz(9220)] ?? "";
            _googlePrivateKey = _config[nsj.dltz(9221)] ?? "";
            // Unlike the email and key, a missing calendar id falls back to a fixed default rather
            // than an empty string.
            _googleCalendarId = _config[nsj.dltz(9222)] ?? nsj.dltz(9223);
        }

        public async Task<string> CrearCitaAsync(string summary, string description, DateTime start, DateTime end, IEnumerable<string>? emailsInvitados = null)
        {
            try
            {
                // Stops before any network work. The exception is caught below, logged and
                // rethrown like any API failure.
                if (string.IsNullOrWhiteSpace(_googleEmail) || string.IsNullOrWhiteSpace(_googlePrivateKey))
                {
                    throw new Exception(nsj.dltz(9224));
                }

                string[] scopes = new[] { CalendarService.Scope.Calendar };

                // Normalises the stored key text before FromPrivateKey reads it: it trims
                // whitespace, then strips surrounding double quotes, then replaces one fixed text
                // with another. The other two methods repeat the same three steps.
                string cleanKey = _googlePrivateKey
                    .Trim()
                    .Trim('"') // Elimina comillas accidentales
                    .Replace(nsj.dltz(9225), nsj.dltz(2547));

                var initializer = new ServiceAccountCredential.Initializer(_googleEmail)
                {
                    Scopes = scopes
                }.FromPrivateKey(cleanKey);

                var credential = new ServiceAccountCredential(initializer);

                var service = new CalendarService(new BaseClientService.Initializer()
                {
                    HttpClientInitializer = credential,
                    ApplicationName = nsj.dltz(9065)
                });

                // ToUniversalTime treats a DateTime of Unspecified kind as local time, so callers
                // must pass local or UTC values for the stored instant to match.
                var newEvent = new Event()
                {
                    Summary = summary,
                    Description = description,
                    Start = new EventDateTime() { DateTimeDateTimeOffset = start.ToUniversalTime() },
                    End = new EventDateTime() { DateTimeDateTimeOffset = end.ToUniversalTime() },
                    Reminders = new Event.RemindersData() { UseDefault = true }
                };

                // Blank or whitespace entries are skipped and the rest are trimmed; duplicates are
                // kept. Attendees is only set when at least one address remains.
                if (emailsInvitados != null)
                {
                    var attendees = new List<EventAttendee>();
                    foreach (var email in emailsInvitados)
                    {
                        if (!string.IsNullOrWhiteSpace(email))
                        {
                            attendees.Add(new EventAttendee() { Email = email.Trim() });
                        }
                    }
                    if (attendees.Count > 0)
                    {
                        newEvent.Attendees = attendees;
                    }
                }

                var request = service.Events.Insert(newEvent, _googleCalendarId);
                // With All, Calendar sends invitation notifications to every guest on insert.
                request.SendUpdates = EventsResource.InsertRequest.SendUpdatesEnum.All;

                var createdEvent = await request.ExecuteAsync();
                _logger.LogInformation(nsj.dltz(9226) + createdEvent.HtmlLink);

                return createdEvent.HtmlLink;
            }
            catch (Exception ex)
            {
                _logger.LogError(nsj.dltz(9227) + ex.Message);
                // A bare throw keeps the original stack trace for the caller.
                throw;
            }
        }

        public async Task<IEnumerable<Event>> GetEventosProximosAsync(DateTime inicio, DateTime fin)
        {
            try
            {
                string cleanKey = _googlePrivateKey.Trim().Trim('"').Replace(nsj.dltz(9225), nsj.dltz(2547));
                var initializer = new ServiceAccountCredential.Initializer(_googleEmail)
                {
                    Scopes = new[] { CalendarService.Scope.Calendar }
                }.FromPrivateKey(cleanKey);
                var credential = new ServiceAccountCredential(initializer);

                var service = new CalendarService(new BaseClientService.Initializer()
                {
                    HttpClientInitializer = credential,
                    ApplicationName = nsj.dltz(9065)
                });

                var request = service.Events.List(_googleCalendarId);
                request.TimeMinDateTimeOffset = inicio.ToUniversalTime();
                request.TimeMaxDateTimeOffset = fin.ToUniversalTime();
                request.ShowDeleted = false;
                // SingleEvents expands recurring events into individual instances, which the
                // Calendar API requires before results can be ordered by start time.
                request.SingleEvents = true;
                request.OrderBy = EventsResource.ListRequest.OrderByEnum.StartTime;
                // The single ExecuteAsync below reads one page of at most 2500 events.
                request.MaxResults = 2500;

                var events = await request.ExecuteAsync();
                return events.Items;
            }
            catch (Exception ex)
            {
                _logger.LogError(nsj.dltz(9228) + ex.Message);
                // Any failure is logged and turned into an empty result instead of an exception.
                return new List<Event>();
            }
        }

        public async Task<List<string>> GetTiemposDisponiblesAsync(DateTime fecha)
        {
            var disponibles = new List<string>();

            try
            {
                // Working window is 09:00 to 18:00 on the date part of fecha; its time of day is
                // ignored.
                DateTime horaMinima = fecha.Date.AddHours(9);
                DateTime horaMaxima = fecha.Date.AddHours(18);

                // Moves the start up to the next half hour. Example: at 10:17:42, resto is 17, so
                // 13 minutes are added giving 10:30:42, then 42 seconds are removed giving
                // 10:30:00. At exactly 10:00, resto is 0 and the start becomes 10:30.
                if (horaMinima < DateTime.Now)
                {
                    horaMinima = DateTime.Now;
                    int resto = horaMinima.Minute % 30;
                    horaMinima = horaMinima.AddMinutes(30 - resto).AddSeconds(-horaMinima.Second);
                }

                // Evita consultas nocturnas en cero o fuera del negocio
                if (horaMinima >= horaMaxima) return disponibles;

                string cleanKey = _googlePrivateKey.Trim().Trim('"').Replace(nsj.dltz(9225), nsj.dltz(2547));

                var initializer = new ServiceAccountCredential.Initializer(_googleEmail)
                {
                    Scopes = new[] { CalendarService.Scope.Calendar }
                }.FromPrivateKey(cleanKey);

                var credential = new ServiceAccountCredential(initializer);

                var service = new CalendarService(new BaseClientService.Initializer()
                {
                    HttpClientInitializer = credential,
                    ApplicationName = nsj.dltz(9065)
                });

                // Queries the whole working window even when horaMinima was moved later; slots are
                // still generated only from horaMinima.
                var request = new FreeBusyRequest
                {
                    TimeMinDateTimeOffset = fecha.Date.AddHours(9).ToUniversalTime(),
                    TimeMaxDateTimeOffset = fecha.Date.AddHours(18).ToUniversalTime(),
                    Items = new List<FreeBusyRequestItem>
                    {
                        new FreeBusyRequestItem { Id = _googleCalendarId }
                    }
                };

                var response = await service.Freebusy.Query(request).ExecuteAsync();

                // If the response has no entry for the calendar, no busy periods are assumed and
                // every slot is offered.
                IList<TimePeriod> busyArchivos = (response.Calendars.ContainsKey(_googleCalendarId)) ? response.Calendars[_googleCalendarId].Busy : new List<TimePeriod>();

                // Slots step in 45-minute blocks and must end by horaMaxima. From 09:00 that gives
                // 12 slots, the last one 17:15 to 18:00.
                for (DateTime slot = horaMinima; slot.AddMinutes(45) <= horaMaxima; slot = slot.AddMinutes(45))
                {
                    DateTime finSlot = slot.AddMinutes(45);
                    bool ocupado = false;

                    foreach (var b in busyArchivos)
                    {
                        // A missing start or end makes the busy period open-ended on that side, so
                        // it blocks every slot in that direction.
                        DateTime busyStart = b.StartDateTimeOffset?.LocalDateTime ?? DateTime.MinValue;
                        DateTime busyEnd = b.EndDateTimeOffset?.LocalDateTime ?? DateTime.MaxValue;

                        // Strict comparisons mean touching periods don't clash. Example: busy
                        // 10:00–10:30 blocks the 09:45 slot but leaves the 10:30 slot free.
                        if (slot < busyEnd && finSlot > busyStart)
                        {
                            ocupado = true;
                            break;
                        }
                    }

                    if (!ocupado)
                    {
                        disponibles.Add(slot.ToString(nsj.dltz(3604)));
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown; any slots already added are still returned.
                _logger.LogError(ex, nsj.dltz(9229));
            }

            return disponibles;
        }
    }
}
