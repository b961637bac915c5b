/*
 * Runs a global text search across several CRM tables and returns rows shaped for display, each
 * with a type, title, subtitle, navigation route, icon and color. One query per entity runs in
 * sequence on the same connection, each limited to the top N rows. The results are concatenated in
 * a fixed entity order, with no ranking across entities. Queries for companies, policies, licenses
 * and reservations are wrapped so that any failure just leaves those rows out. Failures in the
 * prospect, ticket and quote queries reach the caller.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm.Busqueda;

/// <summary>
/// Each query fills one of these through column aliases, so the SQL alias names must match these
/// property names.
/// </summary>
public class ResultadoBusquedaDto
{
    public string Tipo { get; set; } = "";      // "Prospecto" | "Empresa" | "Ticket" | "Poliza" | "Licencia" | "Reserva" | "Cotizacion"
    /// <summary>
    /// This is the key in the entity's own table, so it means something only together with Tipo.
    /// </summary>
    public int Id { get; set; }
    public string Titulo { get; set; } = "";    // principal
    public string? Subtitulo { get; set; }
    public string? Url { get; set; }            // ruta relativa para navegar
    public string? Icono { get; set; }          // bi-* class
    public string? Color { get; set; }
}

/// <summary>Búsqueda global cross-entity.
/// Una consulta por tabla trae el top N de cada entidad y se concatenan los resultados.
/// </summary>
public class BusquedaGlobalService : IBusquedaGlobalService
{
    private readonly ICrmDbContext _db;
    public BusquedaGlobalService(ICrmDbContext db) => _db = db;

    /// <summary>
    /// Returns at most seven times topPorEntidad results. Blank terms and terms shorter than two
    /// characters return an empty list without touching the database; the length is checked before
    /// trimming.
    /// </summary>
    public async Task<IEnumerable<ResultadoBusquedaDto>> BuscarAsync(string termino, int topPorEntidad = 5)
    {
        if (string.IsNullOrWhiteSpace(termino) || termino.Length < 2) return Enumerable.Empty<ResultadoBusquedaDto>();

        using var c = _db.OpenConnection();
        // The term is not escaped, so '%' and '_' typed by the user act as LIKE wildcards.
        var like = "%" + termino.Trim() + "%";
        var resultados = new List<ResultadoBusquedaDto>();

        // 1) Prospectos
        var prospectos = await c.QueryAsync<ResultadoBusquedaDto>(
            @"SELECT TOP (@n)
                'Prospecto' AS Tipo,
                IdProspecto AS Id,
                Nombre AS Titulo,
                ISNULL(Empresa, '') + CASE WHEN Correo IS NOT NULL THEN ' · ' + Correo ELSE '' END AS Subtitulo,
                '/Crm/Pipeline?lead=' + CAST(IdProspecto AS NVARCHAR) AS Url,
                'bi-person-fill' AS Icono,
                '#2563eb' AS Color
            FROM ECRMP_Prospectos
            WHERE Nombre LIKE @q OR Empresa LIKE @q OR Correo LIKE @q OR Telefono LIKE @q OR RFC LIKE @q
            ORDER BY FechaRegistro DESC",
            new { q = like, n = topPorEntidad });
        // The prospect subtitle is the company name, followed by " · " and the email only when an
        // email exists.
        resultados.AddRange(prospectos);

        // 2) Empresas (si la tabla existe)
        try
        {
            // This query has no ORDER BY, so the top rows it returns are not in a defined order.
            // Any exception is swallowed, not only a missing table.
            var empresas = await c.QueryAsync<ResultadoBusquedaDto>(
                @"SELECT TOP (@n)
                    'Empresa' AS Tipo,
                    IdEmpresa AS Id,
                    RazonSocial AS Titulo,
                    ISNULL(NombreComercial, '') + CASE WHEN RFC IS NOT NULL THEN ' · ' + RFC ELSE '' END AS Subtitulo,
                    '/Crm/Empresas/Vista360/' + CAST(IdEmpresa AS NVARCHAR) AS Url,
                    'bi-building' AS Icono,
                    '#0ea5e9' AS Color
                FROM ECRMP_Empresas
                WHERE RazonSocial LIKE @q OR NombreComercial LIKE @q OR RFC LIKE @q",
                new { q = like, n = topPorEntidad });
            resultados.AddRange(empresas);
        }
        catch { /* tabla puede no existir en setups fresh */ }

        // 3) Tickets HelpDesk
        var tickets = await c.QueryAsync<ResultadoBusquedaDto>(
            @"SELECT TOP (@n)
                'Ticket' AS Tipo,
                t.IdTicket AS Id,
                'TK-' + CAST(t.IdTicket AS NVARCHAR) + ' · ' + t.Titulo AS Titulo,
                t.Estado + ' · ' + ISNULL(p.Nombre, '') AS Subtitulo,
                '/Crm/HelpDesk/ticket/' + CAST(t.IdTicket AS NVARCHAR) AS Url,
                'bi-life-preserver' AS Icono,
                '#f59e0b' AS Color
            FROM ECRMP_HelpDesk_Tickets t
            LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
            WHERE t.Titulo LIKE @q OR t.Descripcion LIKE @q
               OR CAST(t.IdTicket AS NVARCHAR) = REPLACE(REPLACE(@qOriginal, 'TK-', ''), 'tk-', '')
            ORDER BY t.FechaCreacion DESC",
            new { q = like, qOriginal = termino.Trim(), n = topPorEntidad });
        // Tickets also match by exact number: "TK-15", "tk-15" and "15" all become "15" once the
        // prefix is removed, and that is compared with the cast id.
        resultados.AddRange(tickets);

        // 4) Cotizaciones
        var cots = await c.QueryAsync<ResultadoBusquedaDto>(
            @"SELECT TOP (@n)
                'Cotizacion' AS Tipo,
                c.IdCotizacion AS Id,
                ISNULL(c.FolioWeb, 'COT-' + CAST(c.IdCotizacion AS NVARCHAR)) AS Titulo,
                c.Estatus + ' · ' + ISNULL(p.Nombre, '') AS Subtitulo,
                '/Crm/Cotizaciones/detalle/' + CAST(c.IdCotizacion AS NVARCHAR) AS Url,
                'bi-file-earmark-text' AS Icono,
                '#16a34a' AS Color
            FROM ECRMP_Cotizaciones c
            LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
            WHERE c.FolioWeb LIKE @q OR p.Nombre LIKE @q OR p.Empresa LIKE @q
               OR CAST(c.IdCotizacion AS NVARCHAR) = @qOriginal
            ORDER BY c.FechaCreacion DESC",
            new { q = like, qOriginal = termino.Trim(), n = topPorEntidad });
        // The title falls back to "COT-" plus the id when FolioWeb is null. The id match compares
        // only the bare term, so "COT-12" is found only through a folio LIKE.
        resultados.AddRange(cots);

        // 5) Pólizas y licencias (si tablas existen)
        try
        {
            // The title uses the policy's name, or its type when the name is null.
            var polizas = await c.QueryAsync<ResultadoBusquedaDto>(
                @"SELECT TOP (@n)
                    'Poliza' AS Tipo,
                    p.IdPoliza AS Id,
                    ISNULL(p.Nombre, p.TipoPoliza) AS Titulo,
                    p.Estatus + ' · ' + ISNULL(e.RazonSocial, '') AS Subtitulo,
                    '/Crm/Polizas/detalle/' + CAST(p.IdPoliza AS NVARCHAR) AS Url,
                    'bi-shield-check' AS Icono,
                    '#8b5cf6' AS Color
                FROM ECRMP_PolizasSoporte p
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = p.IdEmpresa
                WHERE p.Nombre LIKE @q OR p.TipoPoliza LIKE @q OR e.RazonSocial LIKE @q",
                new { q = like, n = topPorEntidad });
            resultados.AddRange(polizas);
        }
        catch { }

        // Licenses get their own try block, so a failure in the policy query doesn't skip them.
        try
        {
            var licencias = await c.QueryAsync<ResultadoBusquedaDto>(
                @"SELECT TOP (@n)
                    'Licencia' AS Tipo,
                    l.IdLicencia AS Id,
                    l.Producto AS Titulo,
                    ISNULL(l.NumeroSerie, '') + ' · ' + ISNULL(e.RazonSocial, '') AS Subtitulo,
                    '/Crm/Licencias/detalle/' + CAST(l.IdLicencia AS NVARCHAR) AS Url,
                    'bi-key' AS Icono,
                    '#dc2626' AS Color
                FROM ECRMP_Licencias l
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = l.IdEmpresa
                WHERE l.Producto LIKE @q OR l.NumeroSerie LIKE @q OR e.RazonSocial LIKE @q",
                new { q = like, n = topPorEntidad });
            resultados.AddRange(licencias);
        }
        catch { }

        // 6) Booking Reservas
        try
        {
            // The start date is formatted as dd/MM/yyyy HH:mm in SQL. The title includes the page
            // title through the LEFT JOIN, which is empty when the page is missing.
            var reservas = await c.QueryAsync<ResultadoBusquedaDto>(
                @"SELECT TOP (@n)
                    'Reserva' AS Tipo,
                    r.IdReserva AS Id,
                    r.ClienteNombre + ' · ' + ISNULL(p.Titulo, '') AS Titulo,
                    FORMAT(r.FechaInicio, 'dd/MM/yyyy HH:mm') + ' · ' + r.Estado AS Subtitulo,
                    '/Crm/Booking?reserva=' + CAST(r.IdReserva AS NVARCHAR) AS Url,
                    'bi-calendar-event' AS Icono,
                    '#10b981' AS Color
                FROM ECRMP_BookingReservas r
                LEFT JOIN ECRMP_BookingPaginas p ON p.IdPagina = r.IdPagina
                WHERE r.ClienteNombre LIKE @q OR r.ClienteEmail LIKE @q OR p.Titulo LIKE @q
                ORDER BY r.FechaInicio DESC",
                new { q = like, n = topPorEntidad });
            resultados.AddRange(reservas);
        }
        catch { }

        // The order of the list follows the order of the queries above, not relevance.
        return resultados.ToList();
    }
}
