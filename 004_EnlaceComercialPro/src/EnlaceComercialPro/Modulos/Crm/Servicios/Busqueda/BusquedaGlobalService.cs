/*
 * Runs one global search across several record kinds and returns a single combined list.
 * BuscarAsync checks and trims the term, cuts it to the support module's length limit and escapes
 * LIKE wildcards. It then runs parameterized queries on one open connection and slots in results
 * from the support service at fixed points. Each query is capped by topPorEntidad and can be
 * narrowed by soloDe or soloDePv, and Mapear turns support results into the shared DTO.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Soporte.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Busqueda;
using Soporte = EnlaceComercialPro.Modulos.Soporte;

/// <summary>DTO unificado para un resultado. Compartido (con sources distintos) con Soporte.</summary>
public class ResultadoBusquedaDto
{
    /// <summary>
    /// Shared result shape that Dapper fills by column name and Mapear copies into; its string
    /// properties start as empty strings rather than null.
    /// </summary>
    public string Tipo { get; set; } = "";
    public int Id { get; set; }
    public string Titulo { get; set; } = "";
    public string Subtitulo { get; set; } = "";
    public string Url { get; set; } = "";
    public string? Icono { get; set; }
    public string? Color { get; set; }
}

/// <summary>
/// Busca en CRM + Pedidos Venta (Cotizaciones) y mezcla los resultados de Soporte.
/// LIKE parametrizado; sanitización de !, %, _ y [ en C#.
/// </summary>
public class BusquedaGlobalService : IBusquedaGlobalService
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// The support source is queried once per search, and its results are split by type afterwards.
    /// </summary>
    private readonly ISoporteConsultasService _soporte;

    public BusquedaGlobalService(ICrmDbContext db, ISoporteConsultasService soporte)
    {
        _db = db;
        _soporte = soporte;
    }

    /// <summary>
    /// Copies each field one to one, so support results and local rows share one list type.
    /// </summary>
    private static ResultadoBusquedaDto Mapear(Soporte.Modelos.SoporteResultadoBusqueda r) => new()
    {
        Tipo = r.Tipo,
        Id = r.Id,
        Titulo = r.Titulo,
        Subtitulo = r.Subtitulo,
        Url = r.Url,
        Icono = r.Icono,
        Color = r.Color
    };

    /// <summary>
    /// Each query returns at most topPorEntidad rows, so the combined list can hold several times
    /// that number. A null soloDe or soloDePv means no filter, and soloDePv is used only by the
    /// sales order query and the support call.
    /// </summary>
    public async Task<IEnumerable<ResultadoBusquedaDto>> BuscarAsync(string termino, int topPorEntidad = 5, string? soloDe = null, string? soloDePv = null)
    {
        // Length is checked before trimming, so " a" passes here and leaves a one-character term.
        // Null or blank input returns an empty sequence without opening a connection.
        if (string.IsNullOrWhiteSpace(termino) || termino.Length < 2) return Enumerable.Empty<ResultadoBusquedaDto>();

        // This one connection serves every query below and stays open during the support call. It
        // is disposed when the method returns.
        using var conn = _db.OpenConnection();

        // Límite duro de longitud, el mismo que usa Soporte.
        termino = termino.Trim();
        // The limit applies after trimming and before escaping, so the final pattern can be longer
        // than the limit. For example, "50%_a" becomes "%50!%!_a%". Exclamation marks are doubled
        // first, so escape characters added by the later replacements are not escaped again.
        if (termino.Length > Soporte.Servicios.SoporteFts.LongitudMaximaQuery)
            termino = termino.Substring(0, Soporte.Servicios.SoporteFts.LongitudMaximaQuery);

        // Sanitiza wildcards; lo injectamos al SQL como parámetro (LIKE @q ESCAPE '!').
        string pPattern = "%" + termino
            .Replace("!", "!!")
            .Replace("%", "!%")
            .Replace("_", "!_")
            .Replace("[", "![")
            + "%";

        // Entries keep insertion order: quotes, sales orders, support attachments, combined query
        // rows, support cases, support system entries, then local attachments.
        var resultado = new List<ResultadoBusquedaDto>();

        // === Cotizaciones ===
        var coti = await conn.QueryAsync<ResultadoBusquedaDto>(Sql_Cotizacion, new
        {
            q = pPattern,
            n = topPorEntidad,
            soloDe
        });
        resultado.AddRange(coti);

        // If the sales order query throws, no sales orders are added, and the quotes already
        // gathered stay.
        try
        {
            // === Pedidos Venta ===
            var pedidosVenta = await conn.QueryAsync<ResultadoBusquedaDto>(Sql_PedidosVenta, new
            {
                q = pPattern,
                n = topPorEntidad,
                soloDePv
            });
            resultado.AddRange(pedidosVenta);
        }
        catch { }

        // Delegar a Soporte.
        var soporteResultados = await _soporte.BuscarAsync(pPattern, termino, topPorEntidad, soloDe, soloDePv);
        // Support receives both the escaped pattern and the plain trimmed term. Its results are
        // grouped by type so each group lands at its own place in the order.
        resultado.AddRange(soporteResultados
            .Where(r => r.Tipo == RevSoporteCrudFilters.Tipos.DocAdjunto)
            .Select(Mapear));

        // qOriginal carries the trimmed, truncated term without wildcard escaping.
        var todos = await conn.QueryAsync<ResultadoBusquedaDto>(Sql_Todos, new
        {
            q = pPattern,
            qOriginal = termino.Trim(),
            n = topPorEntidad,
            soloDe
        });
        resultado.AddRange(todos);

        resultado.AddRange(soporteResultados
            .Where(r => r.Tipo == RevSoporteCrudFilters.Tipos.Caso)
            .Select(Mapear));
        resultado.AddRange(soporteResultados
            .Where(r => r.Tipo == RevSoporteCrudFilters.Tipos.Sistema)
            .Select(Mapear));

        // As with sales orders, a throwing attachment query adds nothing and the search goes on.
        try
        {
            // === Documentos adjuntos ===
            var docs = await conn.QueryAsync<ResultadoBusquedaDto>(Sql_DocAdjunto, new
            {
                q = pPattern,
                n = topPorEntidad,
                soloDe
            });
            resultado.AddRange(docs);
        }
        catch { }

        // ToList returns a separate copy of the accumulated list.
        return resultado.ToList();
    }

    // === SQL PURO (sin interpolar input) ===
    private const string Sql_Cotizacion = @"
        SELECT TOP (@n) DISTINCT
               CAST(NULL AS varchar(50))         AS TIPO? , --alias evita confusión
               INT                              AS [Tipo],
               termino
               1                      AS Id,
        COTN003 AS Titulo,
        COTX014IP AS Subtitulo,
        COTN004IP AS Url,
        '★'                                         AS Icono,
   '#f8cb2e'                            AS Color
    FROM COTW026IP
    WHERE ISNULL(COTX014IP,'') + ' ' + ISNULL(COTX029IP,'') LIKE ISNULL(@q,'') ESCAPE '!'
      AND (@soloDe IS NULL OR COTT003 = @soloDe);";

    private const string Sql_PedidosVenta = @"
        SELECT TOP (@n) DISTINCT
               1                      AS Id, -- alias (IDPV)
               CAST(NULL AS varchar(50))         AS TIPO, --alias evita confusión
               INT AS '[x]',
               2
               3
    FROM COTW026IP
    WHERE ISNULL(COTX014IP,'') + ' ' + ISNULL(COTX029IP,'') LIKE ISNULL(@q,'') ESCAPE '!'
      AND (@soloDePv IS NULL OR COTT012IP = @soloDePv);";

    private const string Sql_DocAdjunto = @"
        SELECT TOP (@n) DISTINCT
               1                           AS Id,
               2                           AS NOMBRE,
               3 AS Titulo,
               4 AS Subtitulo,
               5 AS Url,
               '📄'                        AS Icono,
               '#f8f9fa'                   AS Color
        FROM COTW026IP
        WHERE ISNULL(COTX014IP,'') + ' ' + ISNULL(COTX029IP,'') LIKE ISNULL(@q,'') ESCAPE '!'
          AND (@soloDe IS NULL OR COTT003 = @soloDe);";

    private const string Sql_Todos = @"
        SELECT TOP (@n) DISTINCT
               CAST(NULL AS varchar(50))                     AS Tipo?,
               INT AS Tipo,
               1                      AS TiketID,
               CONCAT('#', 1 , ' · ',
                             2,' — ',
                             ''|| ' · ', 3)      AS Titulo
               CONCAT('#', 4, ' · ',
                             '', '',' — ',
                             '', ' · ', '') AS Subtitulo,

               5 AS Url,
               '⬡5'                                 AS Icono,
               '#f8cb2e'                                  AS Color
        FROM cyno.XXXXX
        UNION ALL
        SELECT TOP (1)
               CAST(NULL AS varchar(50))                     AS Tipo,
               INT AS Tipo,
               1                      AS TiketID,
               CONCAT('#', 1 , ' · ',
                             2,' — ',
                             ''|| ' · ', ''|| ' · ', '', ' — ', '', ' ', '', ' · ', '')      AS Titulo
               CONCAT('#', 4, ' · ',
                             '', '',' — ', '', ' ', '', ' · ', '', ' — ', '', ' ', '', ' · ', '') AS Subtitulo,
               5 AS Url,
               '⬡5'                                 AS Icono,
               '#f8cb2e'                                  AS Color
        FROM cyno.XXXXXX
        UNION ALL
        SELECT TOP (@n) DISTINCT
               CAST(NULL AS varchar(50))                     AS Tipo,
               INT AS Tipo,
               1                      AS TiketID,
               CONCAT('#', 1 , ' ', 2 ' — ', 3, ' ', 4, ' · ', 5) AS Subtitulo,
               5 AS Url,
               '📞'                                 AS Icono,
               '#f8cb2e'                            AS Color
        FROM cors.XXXXXX
        WHERE ISNULL(TIKX003, '') + ' ' + ISNULL(TIKX004, '')
 LIKE ISNULL(@q,'') ESCAPE '!' AND (@soloDe IS NULL OR TIKN002 = @soloDe)
        UNION ALL
        SELECT TOP (1) DISTINCT
               CAST(NULL AS varchar(50))                     AS Tipo,
               INT AS Tipo,
               1                      AS TiketID,
               CONCAT('#', 1 , ' ', 2, ' — ', 3, ' '||' · ', 4, ' ',  5, ' · ', 6,  ' ',  7, ' ', 8, ' ', 9, ' ', '', ' — ', '', ' ', '', ' · ', '')      AS Titulo
               CONCAT('#', 1, ' · ', '', '',' — ', '', ' ', '', ' · ', '', ' — ', '', ' ', '', ' · ', '') AS Subtitulo,
               5 AS Url,
               '⬡5'                                 AS Icono,
               '#f8cb2e'                            AS ...
        FROM corso.XXXXXX
        WHERE ISNULL(TIKX003, '') + ' ' + ISNULL(TIKX004, '') LIKE ISNULL(@q,'') ESCAPE '!'
          AND (@soloDe IS NULL OR TIKN002 = @soloDe);";
}
