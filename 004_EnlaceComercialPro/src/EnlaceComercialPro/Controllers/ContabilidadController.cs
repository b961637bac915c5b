/*
 * Exposes HTTP endpoints under api/contabilidad that link the main database, whose connection
 * string comes from the accessor, with a separate accounting database on the same SQL Server
 * instance, reached by three-part names such as [db].dbo.Polizas. One endpoint finds candidate
 * accounting databases and matches them to the owned business entity by RFC. Another rebuilds the
 * mirror and difference tables in one transaction, and a third pages through the comparison view.
 * Voucher endpoints list and detail rows of vwLBSAccountingPolizasList, checking filters and sort
 * columns against INFORMATION_SCHEMA column names. The sync endpoints copy unsynchronized
 * accPoliza rows and their transactions into Polizas and MovimientosPoliza, stamping
 * SynchronizedOn in the same transaction. Every action creates its own SqlConnection and turns
 * unexpected exceptions into a 500 JSON body with ok=false.
 */
using System.Data;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// Callers need one of the three listed roles, and requests also pass through the RequiresModule
/// filter with these three module codes.
/// </summary>
[ApiController]
[Route("api/contabilidad")]
[Microsoft.AspNetCore.Authorization.Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[RequiresModule("MOD_CONTABILIDAD", "MOD_SDK_ERP", "MOD_COMERCIAL")]
public class ContabilidadController : ControllerBase
{
    /// <summary>
    /// This is evaluated on every access, so each action asks the accessor again when it builds its
    /// SqlConnection.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC();
    private readonly IConnectionStringAccessor _csAccessor;
    private readonly ILogger<ContabilidadController> _logger;
    /// <summary>
    /// This comparison view lives in the main database and is read by ComparativoInfo and
    /// ListarComparativo. It is interpolated into SQL text only as this constant, never from
    /// request input.
    /// </summary>
    private const string VIEW_COMPARATIVO = "vwAccComparativoPolizas";
    /// <summary>
    /// The voucher list view's column list, read from INFORMATION_SCHEMA, is also the whitelist for
    /// filters, the sort column and the id column in the voucher endpoints.
    /// </summary>
    private const string VIEW_POLIZAS = "vwLBSAccountingPolizasList";

    public ContabilidadController(IConnectionStringAccessor csAccessor, ILogger<ContabilidadController> logger)
    {
        _csAccessor = csAccessor;
        _logger = logger;
    }

    /// <summary>Lista BDs candidatas de Contabilidad: nombre ct_*, y RFC/razon que validan si pertenece a la misma empresa que esta en modo Comercial.</summary>
    [HttpGet("databases")]
    public async Task<IActionResult> ListarBdsContabilidad()
    {
        // Returns the plain name list and per-database details. A failure outside the inner try
        // blocks, such as in the sys.databases query, ends in a 500. The connection is not opened
        // explicitly, because Dapper opens and closes a closed connection around each command.
        try
        {
            using var db = new SqlConnection(_connectionString);

            // 1. RFC de la empresa actual en el modo activo (source of truth)
            string? rfcActual = null;
            string? razonActual = null;
            // Reading the owned entity is best-effort. On any error rfcActual stays null, which
            // makes every matchesCurrentEmpresa false and leaves autoMatch null instead of failing
            // the listing.
            try
            {
                // When several owned, non-deleted entities exist, TOP 1 with ORDER BY
                // BusinessEntityID picks the one with the lowest id.
                var miEmp = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                        SELECT TOP 1 BusinessEntityKey AS Rfc, OfficialName AS Razon
                        FROM orgBusinessEntity
                        WHERE IsOwned = 1 AND DeletedOn IS NULL
                        ORDER BY BusinessEntityID");
                if (miEmp != null)
                {
                    // Dapper's dynamic rows implement IDictionary<string, object?>, so columns are
                    // read by their SQL aliases. A non-string value would make the cast throw, and
                    // the catch would swallow it.
                    rfcActual = (string?)(((IDictionary<string, object?>)miEmp)["Rfc"]);
                    razonActual = (string?)(((IDictionary<string, object?>)miEmp)["Razon"]);
                }
            }
            catch { /* no critico */ }

            // 2. Enumerar BDs con patron ct_*
            var bdsNames = (await db.QueryAsync<string>(@"
                    SELECT name
                    FROM sys.databases
                    WHERE name LIKE 'ct[_A-Z]%'
                      AND state_desc = 'ONLINE'
                      AND HAS_DBACCESS(name) = 1
                    ORDER BY name")).ToList();

            // By this point bdsNames holds ONLINE databases the login can access whose names start
            // with "ct" followed by an underscore or a letter, sorted by name. enriched receives
            // one entry per name in that order.
            var enriched = new List<object>();
            // autoMatch stays null unless some database matches, and only the first match in name
            // order is kept. If ctA and ctB both match, autoMatch is ctA.
            string? autoMatch = null;

            foreach (var bd in bdsNames)
            {
                string? rfc = null, razon = null, guid = null;
                // Doubling ] keeps the name valid inside bracket quoting, so a name ct]x becomes
                // [ct]]x].
                var bdQ = bd.Replace("]", "]]");
                // Probes one database. Any error leaves rfc, razon and guid null for that
                // database, and the loop moves on to the next name.
                try
                {
                    // Counts tables named exactly Parametros in that database's catalog. Only a
                    // count of 1 leads to reading the table.
                    var hasParam = await db.ExecuteScalarAsync<int>($@"SELECT COUNT(*) FROM [{bdQ}].sys.tables WHERE name='Parametros'");
                    if (hasParam == 1)
                    {
                        // Only the first row is read, and TOP 1 without ORDER BY does not fix
                        // which row that is when the table holds several.
                        var paramRow = await db.QueryFirstOrDefaultAsync<dynamic>($@"SELECT TOP 1 RFC AS Rfc, RazonSocial AS Razon, GuidEmpresa AS Guid FROM [{bdQ}].dbo.Parametros");
                        if (paramRow != null)
                        {
                            rfc = (string?)(((IDictionary<string, object?>)paramRow)["Rfc"]);
                            razon = (string?)(((IDictionary<string, object?>)paramRow)["Razon"]);
                            guid = (string?)(((IDictionary<string, object?>)paramRow)["Guid"]);
                        }
                    }
                }
                catch { /* BD puede no tener Parametros o columnas diferentes */ }

                // A match needs both RFCs non-empty and equal after trimming, ignoring case. For
                // example, " AB12" and "ab12" match, while a null or empty value on either side
                // never matches.
                bool matches = !string.IsNullOrEmpty(rfcActual) && !string.IsNullOrEmpty(rfc)
                    && rfc!.Trim().Equals(rfcActual!.Trim(), StringComparison.OrdinalIgnoreCase);
                if (matches && autoMatch == null) autoMatch = bd;

                enriched.Add(new { name = bd, rfc, razon, guidEmpresa = guid, matchesCurrentEmpresa = matches });
            }

            // databases keeps the plain name list, databasesInfo carries the per-name details, and
            // currentEmpresa echoes the values used for matching.
            return Ok(new
            {
                ok = true,
                databases = bdsNames,
                databasesInfo = enriched,
                currentEmpresa = new { rfc = rfcActual, razon = razonActual },
                autoMatch = autoMatch  // BD ct_* que corresponde a la empresa actual del modo activo
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/databases] error");
            // The exception message is passed back to the caller in the error body.
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    /// <summary>Ejecuta el equivalente del "Comparativo Contabilidad vs Comercial" leyendo la BD Contabilidad via cross-database 3-part names en Microsoft SQL Server.</summary>
    [HttpPost("comparativo/ejecutar")]
    public async Task<IActionResult> EjecutarComparativo(
        [FromQuery] string? dbContab = null,
        [FromQuery] int? ejercicio = null,
        [FromQuery] int? periodo = null)
    {
        // This regex is what lets dbContab go inside brackets in later SQL: after the "ct" prefix
        // it allows only letters, digits and underscores, with at least one of them. "ctEmpresa_1"
        // passes, while "ct", "ct-x" and "ct]x" get a 400 before any database work.
        if (string.IsNullOrWhiteSpace(dbContab) || !System.Text.RegularExpressions.Regex.IsMatch(dbContab, @"^ct[A-Za-z0-9_]+$"))
            return BadRequest(new { ok = false, error = "Parametro dbContab requerido, formato 'ct<RAZONSOCIAL>'." });

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // Parameterized existence check. A database that is offline or not accessible to the
            // login also gets a 404.
            var existe = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM sys.databases WHERE name = @n AND state_desc = 'ONLINE' AND HAS_DBACCESS(name) = 1",
                new { n = dbContab });
            if (existe == 0) return NotFound(new { ok = false, error = $"BD '{dbContab}' no existe o no es accesible." });

            // Without a Polizas table in the target database, the method returns 400 before
            // touching the mirror tables.
            var tieneTablaPolizas = await db.ExecuteScalarAsync<int>(
                $"SELECT COUNT(*) FROM [{dbContab}].sys.tables WHERE name = 'Polizas'");
            if (tieneTablaPolizas == 0) return BadRequest(new { ok = false, error = $"BD '{dbContab}' no es una BD de BriteVex Contabilidad (sin tabla Polizas)." });

            // Start time from the local clock, used only for the logged and returned duration.
            var inicio = DateTime.Now;
            var polizasContab = 0; var diffSoloComercial = 0; var diffSoloContabilidad = 0;

            // Filtros opcionales (si null, comparativo completo)
            string filtroEjPer = "";
            // The Ejercicio and Periodo filters are built once, as SQL fragments with parameter
            // names. The deletes, the mirror load and both difference inserts reuse them, so every
            // step covers the same slice. With both null, filtroEjPer stays empty and every step
            // spans all rows.
            var prm = new DynamicParameters();
            if (ejercicio.HasValue)
            {
                // With both values given, the fragment becomes " AND Ejercicio = @ejercicio AND
                // Periodo = @periodo", and prm holds both values.
                filtroEjPer += " AND Ejercicio = @ejercicio";
                prm.Add("ejercicio", ejercicio.Value);
            }
            if (periodo.HasValue)
            {
                filtroEjPer += " AND Periodo = @periodo";
                prm.Add("periodo", periodo.Value);
            }

            // NOTA: BriteVex Comercial usa `Num` como campo de folio en Polizas; Contabilidad usa `Folio`.
            // Normalizar idiomas: en la tabla Mirror mapeamos Comercial.Num -> Folio, Comercial.Tipo -> TipoPol de Contabilidad
            // para mantener consistencia con la vista oficial vwAccComparativoPolizas.

            using var tx = await db.BeginTransactionAsync() as SqlTransaction;
            // The order inside the transaction matters. Stale rows for the slice are deleted
            // first, so reruns do not duplicate. The mirror is loaded next, because both
            // difference queries test against it. The commit then makes all steps visible
            // together. Any exception rolls back every step and is rethrown to the outer catch,
            // which returns 500.
            try
            {
                // Limpiar mirror (solo para el filtro)
                await db.ExecuteAsync(
                    $"DELETE FROM dbo.accPolizasBriteVexContabilidad WHERE 1=1 {filtroEjPer}", prm, tx);
                // Difference rows are removed with the same filter, so when no filter is given,
                // both tables are emptied.
                await db.ExecuteAsync(
                    $"DELETE FROM dbo.accPolizasBriteVexDiferencias WHERE 1=1 {filtroEjPer}", prm, tx);

                // Mirror Contabilidad: cargar polizas de la BD Contabilidad de esta empresa
                polizasContab = await db.ExecuteAsync($@"
                        INSERT INTO dbo.accPolizasBriteVexContabilidad
                            (Ejercicio, Periodo, TipoPol, Folio, Concepto, Fecha, Cargos, Abonos, IdDiario, SistOrig)
                        SELECT Ejercicio, Periodo, TipoPol, Folio, Concepto, Fecha,
                               ISNULL(Cargos, 0), ISNULL(Abonos, 0), ISNULL(IdDiario, 0), 2
                        FROM [{dbContab}].dbo.Polizas
                        WHERE 1=1 {filtroEjPer}", prm, tx);

                // Diferencias: polizas que solo existen en Comercial (accPoliza) no en Contabilidad mirror
                var pF = filtroEjPer.Replace("Ejercicio", "p.Ejercicio").Replace("Periodo", "p.Periodo");
                // Inserts Comercial-only vouchers: those with no mirror row having the same
                // Ejercicio, Periodo, Tipo/TipoPol and Num/Folio. The LEFT JOIN keeps vouchers
                // without transactions, whose Cargos and Abonos become 0 through ISNULL(SUM()). In
                // pF, string.Replace is case-sensitive, so "Ejercicio = @ejercicio" becomes
                // "p.Ejercicio = @ejercicio" while the lowercase parameter stays intact. GROUP BY
                // PolizaID yields one row per voucher, and ExecuteAsync returns that count.
                diffSoloComercial = await db.ExecuteAsync($@"
                        INSERT INTO dbo.accPolizasBriteVexDiferencias
                            (Sistema, PolizaID, Ejercicio, Periodo, TipoPol, Folio, Concepto, Fecha,
                             Cargos, Abonos, IdDiario, SistOrig, Descripcion)
                        SELECT 'Comercial', p.PolizaID, p.Ejercicio, p.Periodo, p.Tipo, p.Num,
                               p.Concepto, p.Fecha,
                               ISNULL(SUM(t.Debe), 0), ISNULL(SUM(t.Haber), 0),
                               ISNULL(p.Diario, 0), 1,
                               'Poliza no encontrada en Contabilidad'
                        FROM dbo.accPoliza p
                        LEFT JOIN dbo.accPolizaTransaccion t ON t.PolizaID = p.PolizaID
                        WHERE p.DeletedOn IS NULL
                          {pF}
                          AND NOT EXISTS (
                              SELECT 1 FROM dbo.accPolizasBriteVexContabilidad m
                              WHERE m.Ejercicio = p.Ejercicio
                                AND m.Periodo = p.Periodo
                                AND m.TipoPol = p.Tipo
                                AND m.Folio = p.Num
                          )
                        GROUP BY p.PolizaID, p.Ejercicio, p.Periodo, p.Tipo, p.Num,
                                 p.Concepto, p.Fecha, p.Diario", prm, tx);

                // Diferencias: polizas que solo existen en Contabilidad mirror (no en Comercial)
                var mF = filtroEjPer.Replace("Ejercicio", "m.Ejercicio").Replace("Periodo", "m.Periodo");
                // The reverse check finds mirror rows with no non-deleted accPoliza under the same
                // four keys. Values come straight from the mirror, and IDContabilidad receives
                // m.ID in place of a PolizaID. mF prefixes the columns with "m." using the same
                // case-sensitive replace.
                diffSoloContabilidad = await db.ExecuteAsync($@"
                        INSERT INTO dbo.accPolizasBriteVexDiferencias
                            (Sistema, IDContabilidad, Ejercicio, Periodo, TipoPol, Folio, Concepto, Fecha,
                             Cargos, Abonos, IdDiario, SistOrig, Descripcion)
                        SELECT 'Contabilidad', m.ID, m.Ejercicio, m.Periodo, m.TipoPol, m.Folio,
                               m.Concepto, m.Fecha, m.Cargos, m.Abonos, m.IdDiario, 2,
                               'Poliza no encontrada en Comercial'
                        FROM dbo.accPolizasBriteVexContabilidad m
                        WHERE 1=1 {mF}
                          AND NOT EXISTS (
                              SELECT 1 FROM dbo.accPoliza p
                              WHERE p.Ejercicio = m.Ejercicio
                                AND p.Periodo = m.Periodo
                                AND p.Tipo = m.TipoPol
                                AND p.Num = m.Folio
                                AND p.DeletedOn IS NULL
                          )", prm, tx);

                // The counts kept in the local variables are the row counts of the mirror load and
                // the two difference inserts.
                await tx.CommitAsync();
            }
            catch { await tx.RollbackAsync(); throw; }

            // The duration is rounded to one decimal in the response, so 3.46 seconds is returned
            // as 3.5.
            var dur = (DateTime.Now - inicio).TotalSeconds;
            _logger.LogInformation("[Contabilidad/comparativo/ejecutar] dbContab={Db} ejer={Ej} per={Per} mirror={M} soloCom={SC} soloCont={SCo} duracion={Dur}s",
                dbContab, ejercicio, periodo, polizasContab, diffSoloComercial, diffSoloContabilidad, dur);

            // totalDiferencias sums only the rows inserted for this run's slice, not the whole
            // differences table.
            return Ok(new
            {
                ok = true,
                dbContab,
                ejercicio,
                periodo,
                mirrorContabilidad = polizasContab,
                diferenciasSoloComercial = diffSoloComercial,
                diferenciasSoloContabilidad = diffSoloContabilidad,
                totalDiferencias = diffSoloComercial + diffSoloContabilidad,
                duracionSegundos = Math.Round(dur, 1)
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/comparativo/ejecutar] error");
            return StatusCode(500, new { ok = false, error = ex.GetType().Name + ": " + ex.Message });
        }
    }

    /// <summary>
    /// Read-only status endpoint. It writes nothing and does not run the comparison.
    /// </summary>
    [HttpGet("comparativo/info")]
    public async Task<IActionResult> ComparativoInfo()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // The view is looked up by name in the current database. If it is missing, the
            // response is still 200 with viewExists=false, so callers can show the message instead
            // of an error.
            var existe = await db.ExecuteScalarAsync<int>($@"
                    SELECT COUNT(*) FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME=@v",
                new { v = VIEW_COMPARATIVO });

            if (existe == 0)
            {
                return Ok(new
                {
                    ok = true,
                    viewExists = false,
                    message = "Esta BD no tiene la vista vwAccComparativoPolizas. Instala BriteVex Contabilidad y configura la conexion Comercial->Contabilidad."
                });
            }

            // Both counts span the whole tables and ignore any Ejercicio/Periodo slice used by the
            // last run.
            int totalMirror = await db.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM accPolizasBriteVexContabilidad");
            int totalDif = await db.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM accPolizasBriteVexDiferencias");
            DateTime? ultima = null;
            // MAX(Fecha) is queried only when the mirror has rows, so ultimaPoliza stays null for
            // an empty mirror.
            if (totalMirror > 0)
            {
                ultima = await db.QueryFirstOrDefaultAsync<DateTime?>(
                    "SELECT MAX(Fecha) FROM accPolizasBriteVexContabilidad");
            }

            return Ok(new
            {
                ok = true,
                viewExists = true,
                mirrorCount = totalMirror,
                diferenciasCount = totalDif,
                ultimaPoliza = ultima,
                proximoAccion = "Para ejecutar el comparativo: en BriteVex Comercial -> Menu Polizas -> 'Comparativo Contabilidad vs Comercial'. Luego refresca esta pagina."
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/comparativo/info] error");
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    /// <summary>
    /// Pages through the comparison view. The filters narrow the page and the total, but not the
    /// stats block.
    /// </summary>
    [HttpGet("comparativo")]
    public async Task<IActionResult> ListarComparativo(
        [FromQuery] DateTime? fechaIni = null,
        [FromQuery] DateTime? fechaFin = null,
        [FromQuery] int? ejercicio = null,
        [FromQuery] int? periodo = null,
        [FromQuery] int? tipo = null,
        [FromQuery] string? sistorig = null,
        [FromQuery] int page = 1,
        [FromQuery] int size = 50,
        [FromQuery] string? orderBy = null,
        [FromQuery] string? orderDir = "DESC")
    {
        // A size outside 1..500 falls back to 50, and a page below 1 becomes 1. For example,
        // page=3 and size=20 give offset 40, which returns rows 41–60 in sort order.
        if (size <= 0 || size > 500) size = 50;
        if (page <= 0) page = 1;
        var offset = (page - 1) * size;

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // Validar que la vista exista
            var colsV = await db.QueryAsync<string>(@"
                    SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = @vw",
                new { vw = VIEW_COMPARATIVO });
            // The view's column names act both as an existence check, where none means 404, and as
            // the whitelist for orderBy.
            var validCols = colsV.ToList();
            if (validCols.Count == 0)
                return NotFound(new { ok = false, error = "Vista vwAccComparativoPolizas no existe. Configura BriteVex Contabilidad." });

            // Starting with "WHERE 1=1" lets each filter be appended as " AND ..." in any
            // combination. Values go through parameters, and only fixed column names enter the SQL
            // text.
            var where = new System.Text.StringBuilder("WHERE 1=1");
            var prm = new DynamicParameters();

            if (fechaIni.HasValue) { where.Append(" AND Fecha >= @fechaIni"); prm.Add("fechaIni", fechaIni.Value); }
            if (fechaFin.HasValue) { where.Append(" AND Fecha <= @fechaFin"); prm.Add("fechaFin", fechaFin.Value); }
            if (ejercicio.HasValue) { where.Append(" AND Ejercicio = @ejercicio"); prm.Add("ejercicio", ejercicio.Value); }
            if (periodo.HasValue) { where.Append(" AND Periodo = @periodo"); prm.Add("periodo", periodo.Value); }
            if (tipo.HasValue) { where.Append(" AND TipoPol = @tipo"); prm.Add("tipo", tipo.Value); }
            // sistorig is matched ignoring case: "Comercial" maps to SistOrig 1 and "Contabilidad"
            // to 2, the codes EjecutarComparativo writes. Any other value adds no filter.
            if (!string.IsNullOrEmpty(sistorig))
            {
                // 'Comercial' = solo en Comercial; 'Contabilidad' = solo en Contabilidad
                switch (sistorig.ToLowerInvariant())
                {
                    case "comercial": where.Append(" AND SistOrig = 1"); break;
                    case "contabilidad": where.Append(" AND SistOrig = 2"); break;
                }
            }

            string orderCol;
            // orderBy is used only if it equals a view column ignoring case. Otherwise sorting
            // uses Fecha if the view has it, else the literal Folio, which is not looked up in
            // validCols.
            if (string.IsNullOrWhiteSpace(orderBy) || !validCols.Any(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase)))
            {
                orderCol = validCols.FirstOrDefault(c => c.Equals("Fecha", StringComparison.OrdinalIgnoreCase))
                        ?? "Folio";
            }
            else
            {
                // Uses the view's own spelling of the matched column, so a request for "fecha"
                // sends the stored name inside brackets.
                orderCol = validCols.First(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase));
            }
            // Anything other than "ASC" after trimming and upper-casing, including null, becomes
            // DESC, while " asc " yields ASC.
            var orderDirSafe = orderDir?.Trim().ToUpperInvariant() == "ASC" ? "ASC" : "DESC";

            prm.Add("offset", offset);
            prm.Add("limit", size);

            // Three result sets come back in one round trip: the page, the filtered total, and
            // counts per SistOrig over the whole view. WITH(NOLOCK) reads without shared locks, so
            // the figures can include uncommitted rows from a comparison still running.
            var sql = $@"
                    SELECT *
                    FROM {VIEW_COMPARATIVO} WITH(NOLOCK)
                    {where}
                    ORDER BY [{orderCol}] {orderDirSafe}
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;

                    SELECT COUNT(*) FROM {VIEW_COMPARATIVO} WITH(NOLOCK) {where};

                    SELECT
                        SUM(CASE WHEN SistOrig = 1 THEN 1 ELSE 0 END) AS SoloComercial,
                        SUM(CASE WHEN SistOrig = 2 THEN 1 ELSE 0 END) AS SoloContabilidad,
                        COUNT(*) AS TotalDiferencias
                    FROM {VIEW_COMPARATIVO} WITH(NOLOCK);";

            using var multi = await db.QueryMultipleAsync(sql, prm);
            // Result sets must be read in the order the statements were written. Passing true
            // buffers the page rows before the next set is read.
            var rows = (await multi.ReadAsync<dynamic>(true)).ToList();
            var total = await multi.ReadSingleAsync<int>();
            // On an empty view, SUM returns NULL, so SoloComercial and SoloContabilidad come back
            // null while TotalDiferencias is 0.
            var statsRow = await multi.ReadSingleAsync<dynamic>();

            List<string> fieldNames;
            // Field order comes from the first row's keys, which follow the SELECT column order.
            // With no rows it falls back to validCols, whose query has no ORDER BY.
            if (rows.Count > 0 && rows[0] is IDictionary<string, object> dict)
                fieldNames = dict.Keys.ToList();
            else
                fieldNames = validCols;

            // The filtered total is also sent as the X-Total-Count header, alongside total in the
            // body.
            Response.Headers["X-Total-Count"] = total.ToString();

            return Ok(new
            {
                ok = true,
                total,
                page,
                size,
                orderBy = orderCol,
                orderDir = orderDirSafe,
                fields = fieldNames,
                rows,
                stats = statsRow
            });
        }
        catch (SqlException ex) when (ex.Number == 208)
        {
            // SQL Server error 208 means invalid object name, which happens if the view is gone
            // when the paged query runs. It maps to 404 instead of 500.
            _logger.LogWarning(ex, "[Contabilidad/comparativo] Vista {V} no existe", VIEW_COMPARATIVO);
            return NotFound(new
            {
                ok = false,
                error = "Vista vwAccComparativoPolizas no existe en esta version de BriteVex."
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/comparativo] error");
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    /// <summary>
    /// Returns the voucher view's column metadata in ORDINAL_POSITION order; maxlen is null for
    /// non-character types.
    /// </summary>
    [HttpGet("polizas/columns")]
    public async Task<IActionResult> PolizasColumns()
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            var cols = await db.QueryAsync<dynamic>(@"
                    SELECT
                        c.ORDINAL_POSITION    AS pos,
                        c.COLUMN_NAME         AS name,
                        c.DATA_TYPE           AS dtype,
                        c.IS_NULLABLE         AS nullable,
                        c.CHARACTER_MAXIMUM_LENGTH AS maxlen
                    FROM INFORMATION_SCHEMA.COLUMNS c
                    WHERE c.TABLE_NAME = @vw
                    ORDER BY c.ORDINAL_POSITION", new { vw = VIEW_POLIZAS });

            // An empty column list means the view is not in this database, so the response is 404.
            if (cols.Count() == 0)
                return NotFound(new { ok = false, error = "Vista vwLBSAccountingPolizasList no existe en esta BD. Confirma que BriteVex Contabilidad este instalado y la BD seleccionada." });

            return Ok(new { ok = true, view = VIEW_POLIZAS, columns = cols });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/polizas/columns] error");
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    [HttpGet("polizas")]
    public async Task<IActionResult> ListarPolizas(
        [FromQuery] DateTime? fechaIni = null,
        [FromQuery] DateTime? fechaFin = null,
        [FromQuery] int? ejercicio = null,
        [FromQuery] int? periodo = null,
        [FromQuery] int? tipo = null,
        [FromQuery] string? folio = null,
        [FromQuery] string? concepto = null,
        [FromQuery] int page = 1,
        [FromQuery] int size = 50,
        [FromQuery] string? orderBy = null,
        [FromQuery] string? orderDir = "DESC")
    {
        // Same paging rules as ListarComparativo: a size outside 1..500 becomes 50, and a page
        // below 1 becomes 1.
        if (size <= 0 || size > 500) size = 50;
        if (page <= 0) page = 1;
        var offset = (page - 1) * size;

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // Obtener lista de columnas validos de la vista (previene SQL injection en orderBy dinamico)
            var colsValidos = await db.QueryAsync<string>(@"
                    SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = @vw", new { vw = VIEW_POLIZAS });
            var validCols = colsValidos.ToList();

            if (validCols.Count == 0)
                return NotFound(new { ok = false, error = "Vista vwLBSAccountingPolizasList no existe en esta BD." });

            // Each filter applies only if the view has the needed column. A filter whose column is
            // missing is dropped without error, so the result can be wider than asked.
            var where = new System.Text.StringBuilder("WHERE 1=1");
            var prm = new DynamicParameters();

            if (fechaIni.HasValue && HasCol(validCols, "Fecha")) { where.Append(" AND Fecha >= @fechaIni"); prm.Add("fechaIni", fechaIni.Value); }
            if (fechaFin.HasValue && HasCol(validCols, "Fecha")) { where.Append(" AND Fecha <= @fechaFin"); prm.Add("fechaFin", fechaFin.Value); }
            if (ejercicio.HasValue && HasCol(validCols, "Ejercicio")) { where.Append(" AND Ejercicio = @ejercicio"); prm.Add("ejercicio", ejercicio.Value); }
            if (periodo.HasValue && HasCol(validCols, "Periodo")) { where.Append(" AND Periodo = @periodo"); prm.Add("periodo", periodo.Value); }
            // tipo is applied to Tipo when the view has it, else to TipoPolizaID, else it is
            // dropped.
            if (tipo.HasValue)
            {
                if (HasCol(validCols, "Tipo")) { where.Append(" AND Tipo = @tipo"); prm.Add("tipo", tipo.Value); }
                else if (HasCol(validCols, "TipoPolizaID")) { where.Append(" AND TipoPolizaID = @tipo"); prm.Add("tipo", tipo.Value); }
            }
            // Folio search is a substring match on the number cast to text, so folio "12" matches
            // 12, 112 and 1205. Num is preferred over Numero. The value is wrapped in %, but any %
            // or _ it contains still act as LIKE wildcards.
            if (!string.IsNullOrWhiteSpace(folio))
            {
                if (HasCol(validCols, "Num")) { where.Append(" AND CAST(Num AS NVARCHAR(30)) LIKE @folio"); prm.Add("folio", $"%{folio}%"); }
                else if (HasCol(validCols, "Numero")) { where.Append(" AND CAST(Numero AS NVARCHAR(30)) LIKE @folio"); prm.Add("folio", $"%{folio}%"); }
            }
            // Concepto uses the same %value% pattern, matching any voucher whose Concepto contains
            // the text.
            if (!string.IsNullOrWhiteSpace(concepto) && HasCol(validCols, "Concepto")) { where.Append(" AND Concepto LIKE @concepto"); prm.Add("concepto", $"%{concepto}%"); }

            // Validar orderBy con whitelist ; siempre prefiere PolizaFecha si existe
            string orderCol;
            // When orderBy is missing or unknown, the sort falls back to PolizaFecha, then Fecha,
            // then PolizaID, then the first column returned. validCols is non-empty here, so
            // First() has a value.
            if (string.IsNullOrWhiteSpace(orderBy) || !validCols.Any(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase)))
            {
                orderCol = validCols.FirstOrDefault(c => c.Equals("PolizaFecha", StringComparison.OrdinalIgnoreCase))
                        ?? validCols.FirstOrDefault(c => c.Equals("Fecha", StringComparison.OrdinalIgnoreCase))
                        ?? validCols.FirstOrDefault(c => c.Equals("PolizaID", StringComparison.OrdinalIgnoreCase))
                        ?? validCols.First();
            }
            else
            {
                orderCol = validCols.First(c => c.Equals(orderBy, StringComparison.OrdinalIgnoreCase));
            }
            var orderDirSafe = orderDir?.Trim().ToUpperInvariant() == "ASC" ? "ASC" : "DESC";

            prm.Add("offset", offset);
            prm.Add("limit", size);

            // Two result sets, the page and then the filtered total, are read in that order below.
            var sql = $@"
                    SELECT *
                    FROM {VIEW_POLIZAS} WITH(NOLOCK)
                    {where}
                    ORDER BY [{orderCol}] {orderDirSafe}
                    OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY;

                    SELECT COUNT(*) FROM {VIEW_POLIZAS} WITH(NOLOCK) {where};";

            using var multi = await db.QueryMultipleAsync(sql, prm);
            var rows = (await multi.ReadAsync<dynamic>(true)).ToList();
            var total = await multi.ReadSingleAsync<int>();

            // Extraer nombres de columnas estables del primer row (en orden exacto del SELECT)
            List<string> fieldNames;
            // Dapper rows expose their columns as a dictionary whose keys follow the SELECT *
            // order. With no rows, the field list falls back to validCols.
            if (rows.Count > 0 && rows[0] is IDictionary<string, object> dict)
                fieldNames = dict.Keys.ToList();
            else
                fieldNames = validCols;

            Response.Headers["X-Total-Count"] = total.ToString();

            return Ok(new
            {
                ok = true,
                total,
                page,
                size,
                orderBy = orderCol,
                orderDir = orderDirSafe,
                fields = fieldNames,
                rows
            });
        }
        catch (SqlException ex) when (ex.Number == 208)
        {
            _logger.LogWarning(ex, "[Contabilidad/polizas] Vista {V} no existe", VIEW_POLIZAS);
            return NotFound(new { ok = false, error = "Vista vwLBSAccountingPolizasList no existe. Instala BriteVex Contabilidad o conecta a la BD correcta." });
        }
        catch (SqlException ex)
        {
            // Other SQL errors return their number and state, so the caller can tell which server
            // error occurred.
            _logger.LogError(ex, "[Contabilidad/polizas] SQL error #{Num}", ex.Number);
            return StatusCode(500, new { ok = false, error = $"SQL #{ex.Number}: {ex.Message}", sqlNumber = ex.Number, state = ex.State });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/polizas] error");
            // Despite its name, stack holds the exception's full type name, not a stack trace.
            return StatusCode(500, new { ok = false, error = ex.GetType().Name + ": " + ex.Message, stack = ex.GetType().FullName });
        }
    }

    /// <summary>
    /// The long route constraint means a non-numeric id does not reach this action.
    /// </summary>
    [HttpGet("polizas/{polizaId:long}")]
    public async Task<IActionResult> DetallePoliza(long polizaId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            var cols = (await db.QueryAsync<string>(@"
                    SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS
                    WHERE TABLE_NAME = @vw", new { vw = VIEW_POLIZAS })).ToList();
            if (cols.Count == 0) return NotFound(new { ok = false, error = "Vista vwLBSAccountingPolizasList no existe." });

            // The lookup column is PolizaID if the view has one, else Id. With neither, the action
            // returns 400, since no row can be addressed.
            var idCol = cols.FirstOrDefault(c => c.Equals("PolizaID", StringComparison.OrdinalIgnoreCase))
                     ?? cols.FirstOrDefault(c => c.Equals("Id", StringComparison.OrdinalIgnoreCase));
            if (idCol == null)
                return BadRequest(new { ok = false, error = "Vista no tiene PolizaID ni Id; no se puede consultar detalle." });

            // idCol comes from the view's own column list, so only a real column name is placed in
            // brackets, and the id itself goes as a parameter.
            var poliza = await db.QueryAsync<dynamic>(
                $"SELECT TOP 1 * FROM {VIEW_POLIZAS} WITH(NOLOCK) WHERE [{idCol}] = @id",
                new { id = polizaId });
            var row = poliza.FirstOrDefault();
            if (row == null) return NotFound(new { ok = false, error = $"Poliza {polizaId} no encontrada" });

            // Dapper's dynamic row is normally an IDictionary. If the cast yields null, the action
            // answers 500 instead of throwing.
            var poliza2 = row as IDictionary<string, object>;
            if (poliza2 == null)
                return StatusCode(500, new { ok = false, error = "Poliza row no se mapea a Dictionary" });

            // movimientos stays empty when neither movement source exists.
            List<IDictionary<string, object>> movimientos = new();
            // Movimientos: buscar una vista de movimientos; fallback a accPolizaTransaccion si existe
            var hasMovsView = await db.ExecuteScalarAsync<int>(@"
                    SELECT COUNT(*) FROM INFORMATION_SCHEMA.VIEWS
                    WHERE TABLE_NAME = 'vwLBSAccountingPolizasWithTransactionsList'");
            // Movements come from the transactions view when it exists, filtered by PolizaID with
            // no ORDER BY. Otherwise they come from accPolizaTransaccion ordered by
            // PolizaTransaccionID, and otherwise none are returned. Both queries use the requested
            // polizaId, even when the header row was matched through an Id column.
            if (hasMovsView > 0)
            {
                var movs = await db.QueryAsync<dynamic>(@"
                        SELECT *
                        FROM dbo.vwLBSAccountingPolizasWithTransactionsList WITH(NOLOCK)
                        WHERE PolizaID = @pid",
                    new { pid = polizaId });
                // Rows that are not dictionaries are dropped, and the ! suppresses the nullable
                // warning after that filter.
                movimientos = movs.Select(r => r as IDictionary<string, object>).Where(d => d != null).ToList()!;
            }
            else
            {
                // OBJECT_ID returns NULL for a missing object, which gives 0 here and leaves the
                // movements empty.
                var hasTransTable = await db.ExecuteScalarAsync<int>(@"
                        SELECT CASE WHEN OBJECT_ID('dbo.accPolizaTransaccion') IS NOT NULL THEN 1 ELSE 0 END");
                if (hasTransTable == 1)
                {
                    var movs = await db.QueryAsync<dynamic>(@"
                            SELECT *
                            FROM dbo.accPolizaTransaccion WITH(NOLOCK)
                            WHERE PolizaID = @pid
                            ORDER BY PolizaTransaccionID",
                        new { pid = polizaId });
                    movimientos = movs.Select(r => r as IDictionary<string, object>).Where(d => d != null).ToList()!;
                }
            }

            // movimientoFields takes its keys from the first movement and is an empty list when
            // there are none.
            return Ok(new
            {
                ok = true,
                polizaId,
                poliza = poliza2,
                polizaFields = poliza2.Keys.ToList(),
                movimientos,
                movimientoFields = movimientos.Count > 0 ? movimientos[0].Keys.ToList() : new List<string>()
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/polizas/{Id}] error", polizaId);
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    /// <summary>
    /// Case-insensitive membership test that ListarPolizas uses to decide which filters apply.
    /// </summary>
    private static bool HasCol(List<string> cols, string name)
        => cols.Any(c => c.Equals(name, StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// Sincroniza una poliza de Comercial a Contabilidad cross-DB atomicamente.
    /// - Verifica accPoliza.SynchronizedOn IS NULL (no sincronizada)
    /// - Mapea cuentas por Codigo usando la tabla Cuentas de Contabilidad
    /// - Inserta poliza + movimientos en transaccion atomica con UPDLOCK
    /// - Marca accPoliza.SynchronizedOn solo despues de commit exitoso
    /// </summary>
    [HttpPost("sincronizar-poliza-crossdb/{polizaId:long}")]
    public async Task<IActionResult> SincronizarPolizaCrossDb(
        long polizaId,
        [FromQuery] string? dbContab = null,
        [FromQuery] int idUsuario = 1)
    {
        // Applies the same dbContab rule as EjecutarComparativo. idUsuario defaults to 1 and is
        // written as IdUsuario on the new voucher. Checks before the transaction return 400 or 404
        // without writing anything.
        if (string.IsNullOrWhiteSpace(dbContab) || !System.Text.RegularExpressions.Regex.IsMatch(dbContab, @"^ct[A-Za-z0-9_]+$"))
            return BadRequest(new { ok = false, error = "Parametro dbContab requerido, formato 'ct<RAZONSOCIAL>'." });

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // 1. Validar BD Contabilidad
            var tienePol = await db.ExecuteScalarAsync<int>(
                $"SELECT COUNT(*) FROM [{dbContab}].sys.tables WHERE name IN ('Polizas','MovimientosPoliza','Cuentas')");
            // The IN list counts each of the three table names at most once, so 3 means all exist
            // and anything less gives 400.
            if (tienePol < 3) return BadRequest(new { ok = false, error = $"BD '{dbContab}' no tiene las tablas esperadas." });

            // 2. Cargar poliza Comercial
            var poliza = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT PolizaID, Ejercicio, Periodo, Tipo, Num, Concepto, Fecha,
                           ISNULL(Diario, 0) AS Diario, SynchronizedOn
                    FROM accPoliza
                    WHERE PolizaID = @pid AND DeletedOn IS NULL", new { pid = polizaId });

            // A deleted or missing voucher gives 404. A voucher whose SynchronizedOn is already
            // set gives 400, so this endpoint does not copy it a second time.
            if (poliza == null) return NotFound(new { ok = false, error = "Poliza local no existe o esta borrada." });
            if (poliza.SynchronizedOn != null) return BadRequest(new { ok = false, error = "Poliza ya marcada como sincronizada. Usa el comparativo para verificar." });

            // 3. Cargar movimientos Comercial
            var movs = (await db.QueryAsync<dynamic>(@"
                    SELECT NumCta, Concepto, Debe, Haber, Referencia
                    FROM accPolizaTransaccion
                    WHERE PolizaID = @pid
                    ORDER BY PolizaTransaccionID", new { pid = polizaId })).ToList();

            // A voucher with no transactions is rejected, so a header is never written without
            // movements.
            if (movs.Count == 0) return BadRequest(new { ok = false, error = "Poliza sin movimientos." });

            // 4. Mapear cuentas por codigo
            var codigos = movs.Select(m => (string)m.NumCta).Distinct().ToList();

            // Maps each distinct NumCta to its Id in the accounting Cuentas table, and Dapper
            // expands IN @cods into one parameter per code. A Codigo repeated in Cuentas would
            // make ToDictionary throw, which ends in a 500.
            var cuentasMap = (await db.QueryAsync<dynamic>(
                $"SELECT Codigo, Id FROM [{dbContab}].dbo.Cuentas WHERE Codigo IN @cods",
                new { cods = codigos }))
                .ToDictionary(c => (string)c.Codigo, c => (int)c.Id);

            // Every code must resolve before anything is written. If the movements use codes 101
            // and 201 but Cuentas has only 101, the response is 400 listing 201.
            var faltantes = codigos.Where(c => !cuentasMap.ContainsKey(c)).ToList();
            if (faltantes.Count > 0)
                return BadRequest(new { ok = false, error = $"Cuentas no encontradas en Contabilidad: {string.Join(", ", faltantes)}" });

            int ejercicio = (int)poliza.Ejercicio;
            int periodo = (int)poliza.Periodo;
            int tipoPol = (int)poliza.Tipo;
            int folio = (int)poliza.Num;
            // Concepto is cut to 100 characters, and a null becomes an empty string.
            string concepto = Truncate((string)poliza.Concepto ?? "", 100);
            DateTime fecha = (DateTime)poliza.Fecha;
            int idDiario = (int)poliza.Diario;
            // Header totals are the sums of Debe and Haber over all movements, converted from
            // decimal to double. With movements of Debe 100/0 and Haber 0/100, cargos and abonos
            // are both 100.
            double cargos = movs.Sum(m => (double)(decimal)m.Debe);
            double abonos = movs.Sum(m => (double)(decimal)m.Haber);

            // 5. Transaccion atomica cross-db
            using var tx = await db.BeginTransactionAsync() as Microsoft.Data.SqlClient.SqlTransaction;
            // Inside the transaction, the early exit rolls back explicitly. Exceptions roll back
            // in the catch and are rethrown to the outer handler, which returns 500.
            try
            {
                // Verificar folio no duplicado en Contabilidad
                var existeFolioC = await db.ExecuteScalarAsync<int>(
                    $"SELECT COUNT(*) FROM [{dbContab}].dbo.Polizas WITH(UPDLOCK, HOLDLOCK) WHERE Ejercicio=@e AND Periodo=@p AND TipoPol=@t AND Folio=@f",
                    new { e = ejercicio, p = periodo, t = tipoPol, f = folio }, tx);
                // The folio check holds UPDLOCK, HOLDLOCK on the matching key range. A concurrent
                // sync of the same Ejercicio/Periodo/TipoPol/Folio therefore waits until this
                // transaction ends, then sees the inserted row and returns 409.
                if (existeFolioC > 0)
                {
                    await tx.RollbackAsync();
                    return Conflict(new { ok = false, error = $"Folio {folio} ya existe en Contabilidad para Tipo={tipoPol} Per={periodo}. Posible duplicado." });
                }

                // Id de Polizas en Contabilidad: MAX(Id)+1
                int newPolizaId = await db.ExecuteScalarAsync<int>(
                    $"SELECT ISNULL(MAX(Id), 0) + 1 FROM [{dbContab}].dbo.Polizas WITH(UPDLOCK, HOLDLOCK)", null, tx);
                // newPolizaId is MAX(Id)+1, read under UPDLOCK, HOLDLOCK so concurrent syncs wait
                // instead of reading the same maximum. With MAX 41 the new voucher gets 42, and on
                // an empty table it gets 1. The Guid is created here and returned to the caller.
                string polizaGuid = Guid.NewGuid().ToString("D");

                // Clase 1, Impresa 0, SistOrig 401, Ajuste 0, ConFlujo and ConCuadre 0, an empty
                // TimeStamp and tieneDoctoBancario 0 are fixed. Every other value comes from the
                // Comercial voucher and the computed totals.
                await db.ExecuteAsync($@"INSERT INTO [{dbContab}].dbo.Polizas
                            (Id, Ejercicio, Periodo, TipoPol, Folio, Clase, Impresa,
                             Concepto, Fecha, Cargos, Abonos, IdDiario, SistOrig, Ajuste,
                             IdUsuario, ConFlujo, ConCuadre, TimeStamp, Guid, tieneDoctoBancario)
                          VALUES (@id, @e, @p, @t, @f, 1, 0,
                                  @con, @fe, @car, @abo, @dia, 401, 0,
                                  @user, 0, 0, '', @guid, 0)",
                    new
                    {
                        id = newPolizaId,
                        e = ejercicio,
                        p = periodo,
                        t = tipoPol,
                        f = folio,
                        con = concepto,
                        fe = fecha,
                        car = cargos,
                        abo = abonos,
                        dia = idDiario,
                        user = idUsuario,
                        guid = polizaGuid
                    }, tx);

                // Movimientos: Id siguiendo MAX+1 patron; PolizaID → nuevo
                int newMovId = await db.ExecuteScalarAsync<int>(
                    $"SELECT ISNULL(MAX(Id), 0) FROM [{dbContab}].dbo.MovimientosPoliza WITH(UPDLOCK, HOLDLOCK)", null, tx);

                // Movement ids continue from the current MAX(Id) of MovimientosPoliza, read under
                // the same locks, and are incremented before each insert. With MAX 900 and three
                // movements, the new rows get 901, 902 and 903, with NumMovto 1, 2 and 3 in
                // PolizaTransaccionID order.
                int numMovto = 1;
                foreach (var m in movs)
                {
                    newMovId++;
                    double debe = (double)(decimal)m.Debe;
                    double haber = (double)(decimal)m.Haber;
                    // A movement counts as a debit only when Debe > 0; otherwise it is written as
                    // a credit with Haber as the amount. So a row with both 0 becomes a credit of
                    // 0, and a row with both positive becomes a debit of Debe alone.
                    bool esDebe = debe > 0;
                    // TipoMovto: 0=Debe, 1=Haber
                    double importe = esDebe ? debe : haber;
                    string codigo = (string)m.NumCta;
                    // The lookup always finds a key, because every code was checked against
                    // cuentasMap before the transaction.
                    int cuentaId = cuentasMap[codigo];
                    // A movement without its own Concepto inherits the header concept, which is
                    // already truncated. Referencia is cut to 30 characters.
                    string concM = Truncate((string)m.Concepto ?? concepto, 100);
                    string refM = Truncate((string)m.Referencia ?? "", 30);
                    var movGuid = Guid.NewGuid().ToString("D");

                    // TipoMovto receives !esDebe as a bit: false (0) for a debit and true (1) for
                    // a credit. FechaAplicacion reuses the voucher date, and ImporteME, IdSegNeg
                    // and EsConciliado are written as 0.
                    await db.ExecuteAsync($@"INSERT INTO [{dbContab}].dbo.MovimientosPoliza
                                (Id, IdPoliza, Ejercicio, Periodo, TipoPol, Folio, NumMovto,
                                 IdCuenta, TipoMovto, Importe, ImporteME, Referencia, Concepto,
                                 IdDiario, Fecha, IdSegNeg, TimeStamp, Guid, FechaAplicacion, EsConciliado)
                              VALUES (@id, @pid, @e, @p, @t, @f, @nm,
                                      @cta, @tm, @imp, 0, @ref, @con,
                                      @dia, @fe, 0, '', @guid, @fe, 0)",
                        new
                        {
                            id = newMovId,
                            pid = newPolizaId,
                            e = ejercicio,
                            p = periodo,
                            t = tipoPol,
                            f = folio,
                            nm = numMovto,
                            cta = cuentaId,
                            tm = !esDebe,
                            imp = importe,
                            @ref = refM,
                            con = concM,
                            dia = idDiario,
                            fe = fecha,
                            guid = movGuid
                        }, tx);
                    numMovto++;
                }

                // 6. Marcar accPoliza.SynchronizedOn
                await db.ExecuteAsync(
                    "UPDATE accPoliza SET SynchronizedOn = GETDATE() WHERE PolizaID = @pid",
                    new { pid = polizaId }, tx);

                // SynchronizedOn is set in this same transaction just before the commit, so the
                // mark and the inserted rows become visible together or not at all.
                await tx.CommitAsync();

                _logger.LogInformation("[Contabilidad/sincronizar-poliza-crossdb] PolizaID={Pid} -> Contab Id={CId} Folio={F} ({N} movs)",
                    polizaId, newPolizaId, folio, movs.Count);

                // The response pairs the local polizaId with the new Id and Guid on the accounting
                // side.
                return Ok(new
                {
                    ok = true,
                    polizaId,
                    contabPolizaId = newPolizaId,
                    folio,
                    movimientosInsertados = movs.Count,
                    guid = polizaGuid
                });
            }
            catch
            {
                await tx.RollbackAsync();
                throw;
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/sincronizar-poliza-crossdb] error PolizaID={Pid}", polizaId);
            return StatusCode(500, new { ok = false, error = ex.GetType().Name + ": " + ex.Message });
        }
    }

    /// <summary>Sincroniza todas las polizas pendientes (SynchronizedOn IS NULL) en orden de PolizaID.</summary>
    [HttpPost("sincronizar-pendientes-crossdb")]
    public async Task<IActionResult> SincronizarPendientesCrossDb(
        [FromQuery] string? dbContab = null,
        [FromQuery] int limit = 100,
        [FromQuery] int idUsuario = 1)
    {
        // Applies the same dbContab check. A limit outside 1..1000 becomes 100.
        if (string.IsNullOrWhiteSpace(dbContab) || !System.Text.RegularExpressions.Regex.IsMatch(dbContab, @"^ct[A-Za-z0-9_]+$"))
            return BadRequest(new { ok = false, error = "Parametro dbContab requerido." });
        if (limit <= 0 || limit > 1000) limit = 100;

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();

            // Selects the oldest pending vouchers by PolizaID, reading with NOLOCK. A voucher that
            // fails validation stays pending, so the next call selects it again.
            var ids = (await db.QueryAsync<long>(
                @"SELECT TOP (@lim) PolizaID
                    FROM accPoliza WITH(NOLOCK)
                    WHERE SynchronizedOn IS NULL AND DeletedOn IS NULL
                    ORDER BY PolizaID ASC", new { lim = limit })).ToList();

            int ok = 0, fail = 0;
            var detalles = new List<object>();

            // Vouchers are processed one after another. Each goes through SincronizarPolizaCrossDb
            // with its own connection and transaction, so a failure does not undo earlier
            // successes.
            foreach (var pid in ids)
            {
                try
                {
                    var r = await SincronizarPolizaCrossDb(pid, dbContab, idUsuario);
                    // Only an OkObjectResult counts as success; 400, 404, 409 and 500 results
                    // record their status code. Since the single-voucher action turns its own
                    // exceptions into a 500 result, this catch sees only errors raised outside it.
                    if (r is OkObjectResult) { ok++; detalles.Add(new { polizaId = pid, ok = true }); }
                    else { fail++; detalles.Add(new { polizaId = pid, ok = false, status = (r as ObjectResult)?.StatusCode }); }
                }
                catch (Exception ex)
                {
                    fail++;
                    detalles.Add(new { polizaId = pid, ok = false, error = ex.Message });
                }
            }

            // The response is 200 with ok=true even when every voucher failed, and exitosas and
            // fallidas carry the actual outcome.
            return Ok(new
            {
                ok = true,
                pendientesProcesadas = ids.Count,
                exitosas = ok,
                fallidas = fail,
                detalles
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[Contabilidad/sincronizar-pendientes-crossdb] error");
            return StatusCode(500, new { ok = false, error = ex.Message });
        }
    }

    /// <summary>
    /// Returns "" for null or empty input and otherwise keeps the first max characters, so a
    /// 150-character concept becomes its first 100. Substring counts UTF-16 code units.
    /// </summary>
    private static string Truncate(string s, int max)
    {
        if (string.IsNullOrEmpty(s)) return "";
        return s.Length <= max ? s : s.Substring(0, max);
    }
}
