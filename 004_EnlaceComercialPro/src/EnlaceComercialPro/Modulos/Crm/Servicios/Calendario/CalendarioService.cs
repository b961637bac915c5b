/*
 * Merges client activities and resource reservations whose date falls in a half-open range into
 * one list of calendar events, sorted by start time. Both queries run on one connection and share
 * the same date and optional user filter. Each row becomes an event with a prefixed id, a title,
 * start and end text, a colour, and extra details.
 */
using EnlaceComercialPro.Services.Crm.Calendario;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Datos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Calendario;

/// <summary>
/// Agrega actividades y reservas TINS en una sola lista de eventos para el widget del calendario.
/// </summary>
public class CalendarioService : ICalendarioService
{
    /// <summary>
    /// Supplies the connection that both queries in ListarEventosAsync share.
    /// </summary>
    private readonly ICrmDbContext _db;

    public CalendarioService(ICrmDbContext db) => _db = db;

    /// <summary>
    /// The two flags pick which sources are read. If both are false, the result is an empty list.
    /// When soloDe is null no user filter applies; otherwise it must parse as an integer.
    /// </summary>
    public async Task<IEnumerable<CalendarioEvento>> ListarEventosAsync(
        DateTime desde,
        DateTime hasta,
        bool incluirActividades,
        bool incluirReservas,
        string? soloDe = null)
    {
        var eventos = new List<CalendarioEvento>();
        // Opened once and disposed when the method returns, after both queries finish.
        using var conn = _db.OpenConnection();

        // The range includes desde and excludes hasta. In the filter, a null soloDe keeps every
        // row, even rows with no matching user. A non-numeric soloDe makes TRY_CAST return NULL,
        // so no row matches.
        if (incluirActividades)
        {
            var sql = @"
                SELECT
                    a.ID           AS Id,
                    a.Tipo         AS Subtipo,
                    a.Fecha        AS Fecha,
                    a.Notas        AS Notas,
                    a.Completado   AS Completado,
                    c.Nombre       AS Cliente,
                    a.IdContacto,
                    a.IdProspecto,
                    a.IdSource,
                    a.IdOportunidad,
                    a.Asunto       AS Asunto,
                    c.Nombre       AS Creador
                FROM crm.tbActividades a
                LEFT JOIN crm.tbClientes c ON a.IdCliente = c.ID
                LEFT JOIN seg.tbUsuarios u ON a.IdUsuario = u.ID
                WHERE a.Fecha >= @desde AND a.Fecha < @hasta
                  AND (@soloDe IS NULL OR u.UsuarioJalvabex = TRY_CAST(@soloDe AS INT))";

            foreach (var row in await conn.QueryAsync<dynamic>(sql, new { desde, hasta, soloDe }))
            {
                // A null type falls back to "Llamada", and that value then picks the colour and
                // the title bracket.
                string subtipo = (string)(row.Subtipo ?? "Llamada");
                bool completado = (bool)row.Completado;
                DateTime inicio = (DateTime)row.Fecha;
                // A null duration falls back to 30 minutes, so an activity at 09:00 ends at 09:30.
                int duracion = (int?)row.DuracionMinutos ?? 30;
                string color = ColorPorTipo(subtipo, completado);
                string cliente = (string)(row.Cliente ?? "");
                string asunto = (string)(row.Asunto ?? "Actividad");

                // The "act-" prefix keeps activity ids distinct from reservation ids taken from
                // another table, so both activity 7 and reservation 7 can appear. With type
                // "Llamada", subject "Seguimiento" and no client, the title is "[Llamada]
                // Seguimiento"; a client name is appended after a dash.
                eventos.Add(new CalendarioEvento
                {
                    Id = $"act-{row.Id}",
                    Title = $"[{subtipo}] {asunto}{(string.IsNullOrEmpty(cliente) ? "" : $" — {cliente}")}",
                    Start = inicio.ToString("yyyy-MM-ddTHH:mm:ss"),
                    End = inicio.AddMinutes(duracion).ToString("yyyy-MM-ddTHH:mm:ss"),
                    Color = color,
                    TextColor = "#ffffff",
                    AllDay = false,
                    ExtendedProps = new CalendarioExtendedProps
                    {
                        Tipo = "Actividad",
                        Subtipo = subtipo,
                        Notas = row.Notas,
                        Completado = completado,
                        Cliente = cliente,
                        IdSource = (int)row.Id
                    }
                });
            }
        }

        // Uses the same range and user filter as activities, matched on the requesting user.
        if (incluirReservas)
        {
            var sql = @"
                SELECT
                    r.ID           AS Id,
                    r.Tipo         AS Subtipo,
                    r.Fecha        AS Fecha,
                    r.FechaInicio  AS FechaInicio,
                    r.FechaFin     AS FechaFin,
                    r.Observaciones AS Observaciones,
                    r.Estado       AS Estado,
                    c.Nombre       AS Cliente,
                    r.IdUsuarioSolicita,
                    s.Nombre       AS NombreSource
                FROM crm.tbReservasTINSources r
                LEFT JOIN crm.tbClientes c ON r.IdCliente = c.ID
                LEFT JOIN seg.tbUsuarios u ON r.IdUsuarioSolicita = u.ID
                LEFT JOIN crm.tbSources s ON r.IdSource = s.ID
                WHERE r.Fecha >= @desde AND r.Fecha < @hasta
                  AND (@soloDe IS NULL OR u.UsuarioJalvabex = TRY_CAST(@soloDe AS INT))";

            foreach (var row in await conn.QueryAsync<dynamic>(sql, new { desde, hasta, soloDe }))
            {
                // Green marks only the "Completado" status. Any other status, including the
                // "Pendiente" default, gets the row colour or blue.
                string estado = (string)(row.Estado ?? "Pendiente");
                string color = estado == "Completado"
                    ? "#4CAF50"   // verde
                    : (string)(row.Color ?? "#3788d8");  // azul estándar
                string cliente = (string)row.Cliente;
                string nombreSource = (string)(row.NombreSource ?? "Sin nombre");
                DateTime inicio = (DateTime)row.FechaInicio;
                DateTime fin = (DateTime)row.FechaFin;

                eventos.Add(new CalendarioEvento
                {
                    Id = $"res-{row.Id}",
                    Title = $"🔑 {nombreSource} — {cliente}",
                    Start = inicio.ToString("yyyy-MM-ddTHH:mm:ss"),
                    End = fin.ToString("yyyy-MM-ddTHH:mm:ss"),
                    Color = color,
                    TextColor = "#ffffff",
                    AllDay = false,
                    ExtendedProps = new CalendarioExtendedProps
                    {
                        Tipo = "Reserva",
                        Subtipo = estado,
                        Notas = row.Notas,
                        Cliente = cliente,
                        IdSource = (int)row.Id
                    }
                });
            }
        }

        // Sorting the text works because the fixed-width yyyy-MM-ddTHH:mm:ss format orders the
        // same as time order, so activities and reservations interleave chronologically.
        return eventos.OrderBy(e => e.Start).ToList();
    }

    /// <summary>
    /// The completed check comes first, so ("Correo", true) gives green rather than purple. Unknown
    /// types such as "Visita" get grey.
    /// </summary>
    private static string ColorPorTipo(string tipo, bool completado) => tipo switch
    {
        _ when completado => "#4CAF50",   // verde
        "Llamada" => "#2196F3", // azul
        "Correo" => "#9C27B0", // morado
        "Tarea" => "#FF9800", // naranja
        "Reunión" => "#F44336", // rojo
        _ => "#607D8B"    // gris
    };
}
