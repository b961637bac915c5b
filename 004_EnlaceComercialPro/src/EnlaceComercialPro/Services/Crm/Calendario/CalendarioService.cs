/*
 * Builds one time-sorted list of calendar events for a date range from two sources: scheduled CRM
 * activities and booking reservations, each left-joined to its prospect or booking page. A single
 * connection from the injected context serves both Dapper queries, and each flag decides on its
 * own whether its query runs. Every row becomes a CalendarioEvento with local timestamp strings, a
 * colour and extended properties that record the source kind and row id.
 */
using Dapper;

namespace EnlaceComercialPro.Services.Crm.Calendario
{
    public class CalendarioService : ICalendarioService
    {
        private readonly ICrmDbContext _db;
        public CalendarioService(ICrmDbContext db) => _db = db;

        /// <summary>
        /// The range is half-open (desde inclusive, hasta exclusive) and tests only the start date,
        /// so an event that starts before desde is left out even if it runs into the range. With
        /// both flags false the result is an empty list.
        /// </summary>
        public async Task<IEnumerable<CalendarioEvento>> ListarEventosAsync(
            DateTime desde, DateTime hasta, bool incluirActividades, bool incluirReservas)
        {
            var lista = new List<CalendarioEvento>();
            using var c = _db.OpenConnection();

            if (incluirActividades)
            {
                var actividades = await c.QueryAsync<dynamic>(@"
                    SELECT a.IdActividad, a.IdProspecto, a.Tipo, a.FechaProgramada,
                           a.Asunto, a.Notas, a.Completado, a.DuracionMinutos,
                           p.Nombre AS ProspectoNombre, p.Empresa AS ProspectoEmpresa
                    FROM ECRMP_Actividades a
                    LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = a.IdProspecto
                    WHERE a.FechaProgramada >= @desde AND a.FechaProgramada < @hasta
                    ORDER BY a.FechaProgramada",
                    new { desde, hasta });

                foreach (var a in actividades)
                {
                    // A null Tipo counts as "Llamada", and a null duration counts as 30 minutes.
                    // For example, an activity at 10:00 with no duration ends at 10:30.
                    var tipo     = (string)(a.Tipo ?? "Llamada");
                    var completa = (bool)a.Completado;
                    var fecha    = (DateTime)a.FechaProgramada;
                    int durMin   = (int?)a.DuracionMinutos ?? 30;

                    var color = ColorPorTipo(tipo, completa);
                    var cliente = (string?)a.ProspectoNombre ?? "";
                    var asunto  = (string?)a.Asunto ?? "(sin asunto)";
                    // The "act-" and "rsv-" prefixes keep ids distinct, because the numeric ids
                    // come from two different tables.
                    lista.Add(new CalendarioEvento
                    {
                        Id       = "act-" + a.IdActividad,
                        Title    = $"[{tipo}] {asunto}" + (string.IsNullOrEmpty(cliente) ? "" : $" · {cliente}"),
                        Start    = fecha.ToString("yyyy-MM-ddTHH:mm:ss"),
                        End      = fecha.AddMinutes(durMin).ToString("yyyy-MM-ddTHH:mm:ss"),
                        Color    = color,
                        TextColor = "#ffffff",
                        AllDay   = false,
                        ExtendedProps = new CalendarioExtendedProps
                        {
                            Tipo       = "actividad",
                            Subtipo    = tipo,
                            Notas      = a.Notas,
                            Completado = completa,
                            IdSource   = (int)a.IdActividad,
                            Cliente    = cliente
                        }
                    });
                }
            }

            if (incluirReservas)
            {
                var reservas = await c.QueryAsync<dynamic>(@"
                    SELECT r.IdReserva, r.IdPagina, r.FechaInicio, r.FechaFin,
                           r.ClienteNombre, r.ClienteEmail, r.Estado, r.Notas,
                           p.Titulo AS PaginaTitulo, p.Color AS PaginaColor
                    FROM ECRMP_BookingReservas r
                    LEFT JOIN ECRMP_BookingPaginas p ON p.IdPagina = r.IdPagina
                    WHERE r.FechaInicio >= @desde AND r.FechaInicio < @hasta
                    ORDER BY r.FechaInicio",
                    new { desde, hasta });

                foreach (var r in reservas)
                {
                    var estado = (string)(r.Estado ?? "CONFIRMADA");
                    // Cancelled reservations use the same grey as completed activities. Other
                    // reservations take their page colour, or green when the page row or its
                    // colour is missing.
                    var color  = estado == "CANCELADA" ? "#94a3b8" : ((string?)r.PaginaColor ?? "#10b981");
                    lista.Add(new CalendarioEvento
                    {
                        Id    = "rsv-" + r.IdReserva,
                        Title = $"📅 {(string?)r.PaginaTitulo ?? "Reserva"} · {(string?)r.ClienteNombre}",
                        Start = ((DateTime)r.FechaInicio).ToString("yyyy-MM-ddTHH:mm:ss"),
                        End   = ((DateTime)r.FechaFin).ToString("yyyy-MM-ddTHH:mm:ss"),
                        Color = color,
                        TextColor = "#ffffff",
                        AllDay    = false,
                        ExtendedProps = new CalendarioExtendedProps
                        {
                            Tipo     = "reserva",
                            Subtipo  = estado,
                            Notas    = r.Notas,
                            Cliente  = (string?)r.ClienteNombre,
                            IdSource = (int)r.IdReserva
                        }
                    });
                }
            }

            // Each query is sorted on its own and reservations are appended after activities, so
            // the combined list must be re-sorted. Sorting the Start strings works because the
            // fixed-width format orders the same way as the dates. OrderBy is stable, so when
            // times are equal, activities stay ahead of reservations.
            return lista.OrderBy(e => e.Start).ToList();
        }

        /// <summary>
        /// The completed test comes first, so every completed activity is grey whatever its type.
        /// Unknown types fall through to slate.
        /// </summary>
        private static string ColorPorTipo(string tipo, bool completado) => tipo switch
        {
            _ when completado => "#94a3b8",
            "Llamada"  => "#3b82f6",
            "Email"    => "#10b981",
            "Reunion"  => "#8b5cf6",
            "Visita"   => "#f59e0b",
            _          => "#64748b"
        };
    }
}
