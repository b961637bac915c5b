/*
 * Serves the accounting side of the sales link over HTTP. Every action works on the tenant's
 * commercial connection string from the accessor, hands the SQL work to the static helpers
 * ContabilidadComparativo and ContabilidadCrossDb, and turns their result states into HTTP codes
 * with a uniform { ok, ... } body. The accounting database name always comes from
 * DerivarContabDbTenantAsync, and a client-supplied dbContab value never reaches a helper. Bulk
 * sync reuses the single-voucher action in a loop. Unexpected exceptions are logged with full
 * detail, but the client only gets a generic message.
 */
using System.Linq;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Xml.Linq;

using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Contabilidad.Datos;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Services;

using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// API HTTP del módulo de Contabilidad: comparativo Comercial↔Contabilidad,
/// listado y detalle de pólizas, y sincronización crossdb de pólizas.
/// La BD de Contabilidad se deriva siempre del tenant.
/// </summary>
[ApiController]
[Route("api/contabilidad")]
[Authorize]
[RequiresModule("MOD_CONTABILIDAD", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("Contabilidad.*")]
public class ContabilidadController : ControllerBase
{
    // Vista del comparativo de pólizas.
    private const string VIEW_COMPARATIVO = "vwAccComparativoPolizas";

    /// <summary>
    /// Source of the tenant's commercial connection string, read again on every use of
    /// _connectionString.
    /// </summary>
    private readonly EnlaceComercialPro.Services.IConnectionStringAccessor _csAccessor;
    private readonly ILogger<ContabilidadController> _logger;

    // Vista del listado de pólizas.
    private const string VIEW_POLIZAS = "vwLBSAccountingPolizasList";

    // Usuario del sistema para el crossdb inverso.
    private const int CONTAB_SIST_USER = 1;

    /// <summary>
    /// Both dependencies come from dependency injection and are only stored here, so the controller
    /// holds no per-request state of its own.
    /// </summary>
    public ContabilidadController(
        EnlaceComercialPro.Services.IConnectionStringAccessor csAccessor,
        ILogger<ContabilidadController> logger)
    {
        _csAccessor = csAccessor;
        _logger = logger;
    }

    /// <summary>
    /// This is an expression-bodied property, so each access calls GetConexionIBC again instead of
    /// caching a value. Methods that touch it several times therefore ask the accessor several
    /// times within one request.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC(); // BD comercial del tenant

    // ─────────────────────────────────────────────────────────────────────
    // GET /api/contabilidad/comparativo/info  — ¿está lista la vista?
    // ─────────────────────────────────────────────────────────────────────
    /// <summary>
    /// Indica si la vista del comparativo existe y devuelve los conteos de la
    /// última ejecución.
    /// </summary>
    [RequiresPermission("Contabilidad.Comparativo")]
    [HttpGet("comparativo/info")]
    public async Task<IActionResult> ComparativoInfo()
    {
        try
        {
            var info = await ContabilidadComparativo.ComparativoInfoAsync(_connectionString);

            // A missing view is not an error here. The endpoint still answers 200 with vistaExiste
            // = false so the client can show that accounting is inactive, unlike the list
            // endpoints, which answer 404.
            if (!info.VistaExiste)
                return Ok(new { ok = true, vistaExiste = false, mensaje = "Contabilidad no activa para este tenant" });

            return Ok(new
            {
                ok = true,
                vistaExiste = true,
                polizasContabilidad = info.PolizasContabilidad,
                diferencias = info.Diferencias,
                ultimaEjecucion = info.UltimaEjecucion,
                instruccionEjecucion = "Comparativo listo"
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.ComparativoInfo");
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
    }

    // ─────────────────────────────────────────────────────────────────────
    // GET /api/contabilidad/comparativo
    // ─────────────────────────────────────────────────────────────────────
    /// <summary>Página comparativo: pagina sobre la vista (filtros ejercicio/periodo/tipo/sistorig/rango de fechas); 404 si la vista no existe.</summary>
    [RequiresPermission("Contabilidad.Comparativo")]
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
        [FromQuery] string orderDir = "DESC")
    {
        // Out-of-range sizes fall back to 50 rather than being clamped, so size=0 and size=600
        // both become 50. A page of zero or less becomes 1, which keeps the offset from going
        // negative.
        if (size <= 0 || size > 500) size = 50;
        if (page <= 0) page = 1;
        // The offset is zero-based. For example, page=3 and size=50 give (3-1)*50 = 100, so the
        // query skips the first 100 rows.
        var offset = (page - 1) * size;

        try
        {
            // orderBy and orderDir go to the helper as raw text. The response echoes p.OrderCol
            // and p.OrderDir back instead, which are the values the helper settled on.
            ComparativoPagina p = await ContabilidadComparativo.ComparativoAsync(
                _connectionString, fechaIni, fechaFin, ejercicio, periodo, tipo,
                sistorig, offset, size, orderBy, orderDir);

            // A null page is how the helper reports that the comparison view is absent. The catch
            // below covers the case where the missing view only shows up as a SQL error.
            if (p is null)
                return NotFound(new { ok = false, error = "Vista no existe" });

            // Column names come from the first row's keys when rows are dictionaries, so they
            // match the real row shape. An empty page falls back to p.Columnas, which lets the
            // grid still draw its headers.
            List<string> cols = p.Filas.Count > 0 && p.Filas[0] is IDictionary<string, object?> d
                ? d.Keys.ToList()
                : p.Columnas;

            // The total is sent both as a header and in the body, so a client can read it from
            // either place.
            Response.Headers["X-Total-Count"] = p.Total.ToString();
            return Ok(new
            {
                ok = true,
                total = p.Total,
                page,
                size,
                orderBy = p.OrderCol,
                orderDir = p.OrderDir,
                columns = cols,
                rows = p.Filas,
                resumen = p.Resumen
            });
        }
        catch (Microsoft.Data.SqlClient.SqlException sqlEx) when (sqlEx.Number == 208)
        {
            // SQL Server error 208 is "invalid object name". The filter maps only that number to
            // 404, and every other SqlException falls through to the generic 500 handler.
            _logger.LogWarning(sqlEx, "Vista {View} no existe", "vwAccComparativoPolizas");
            return NotFound(new { ok = false, error = "Vista no existe" });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.ListarComparativo");
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
    }

    // ─────────────────────────────────────────────────────────────────────
    // GET /api/contabilidad/databases
    // ─────────────────────────────────────────────────────────────────────
    /// <summary>
    /// BD de Contabilidad del tenant con los datos de su empresa (RFC, razón
    /// social, GUID), junto a los de la empresa Comercial.
    /// </summary>
    [RequiresPermission("Contabilidad.Comparativo")]
    [HttpGet("databases")]
    public async Task<IActionResult> ListarBdsContabilidad()
    {
        try
        {
            // The commercial company's tax ID and business name are read first. They are the
            // fallback when the accounting company leaves those fields null.
            var (rfc, razon) = await ContabilidadComparativo.ObtenerEmpresaComercialAsync(_connectionString);
            // At most one accounting database is ever listed, namely the one derived for the
            // tenant. The lists below therefore hold zero or one entry.
            string? dbContab = await DerivarContabDbTenantAsync();

            List<string> databases = new();
            List<object> detallado = new();

            // When no database is derived, the response is still 200 with empty lists and a null
            // autoMatch, not an error.
            if (!String.IsNullOrWhiteSpace(dbContab))
            {
                ContabilidadPropia? propia = await ContabilidadComparativo.LeerContabilidadPropiaAsync(_connectionString, dbContab);
                // A derived name whose company data cannot be read is left out entirely, so the
                // client never sees a database it cannot use. Any entry that is listed always
                // carries match = true.
                if (propia != null)
                {
                    databases.Add(dbContab);
                    detallado.Add(new
                    {
                        name = dbContab,
                        rfc = propia.Rfc ?? rfc,
                        razonSocial = propia.Razon ?? razon,
                        guidEmpresa = propia.Guid,
                        match = true
                    });
                }
            }

            // autoMatch is the single listed database, or null when the list is empty.
            return Ok(new
            {
                ok = true,
                databases,
                detallado,
                empresaComercial = new { rfc, razon },
                autoMatch = databases.FirstOrDefault()
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.ListarBdsContabilidad");
            return StatusCode(500, new { ok = false, error = "No se pudieron consultar las bases de contabilidad." });
        }
    }

    // ─────────────────────────────────────────────────────────────────────
    // POST /api/contabilidad/comparativo/ejecutar
    // ─────────────────────────────────────────────────────────────────────
    /// <summary>
    /// Recalcula el Comparativo contra la BD de Contabilidad del tenant
    /// (valida que sea una BD de Contabilidad real).
    /// </summary>
    [RequiresPermission("Contabilidad.Comparativo")]
    [HttpPost("comparativo/ejecutar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> EjecutarComparativo(
        [FromQuery] string? dbContab = null,
        [FromQuery] int? ejercicio = null,
        [FromQuery] int? periodo = null)
    {
        // Resolución de la BD de Contabilidad = derivación del tenant, NUNCA
        // un parámetro suelto del cliente (evita consultar una BD ajena).
        dbContab = await DerivarContabDbTenantAsync();
        // The dbContab query value was replaced just above, so this check rejects only a tenant
        // with no accounting database configured.
        if (String.IsNullOrWhiteSpace(dbContab))
            return BadRequest(new { ok = false, error = "Contabilidad no está configurada para este tenant" });

        try
        {
            // The timer starts before the helper call, so the reported duration covers all of the
            // helper's work. It does not include the validation or the tenant lookup above.
            DateTime inicio = DateTime.UtcNow;
            ComparativoEjecucion r =
                await ContabilidadComparativo.ComparativoEjecucionAsync(
                    _connectionString, dbContab, ejercicio, periodo);

            // The helper reports a database that cannot be reached as 404, and a reachable
            // database without the expected accounting tables as 400. Only other states reach the
            // success path.
            if (r.Estado == ComparativoEjecucionEstado.BaseNoAccesible)
                return NotFound(new { ok = false, error = $"Base de contabilidad '{dbContab}' no accesible" });
            if (r.Estado == ComparativoEjecucionEstado.NoEsContabilidad)
                return BadRequest(new { ok = false, error = $"La base de contabilidad '{dbContab}' no parece ser una BD de Enlace.Contabilidad (falta SignaloVersion o SignaloTareas)" });

            double duracion = (DateTime.UtcNow - inicio).TotalSeconds;
            _logger.LogInformation(
                "Comparativo ejecutado en {DbContab} (ejercicio={Ejercicio}, periodo={Periodo}): contabilidad={PolizasContabilidad}, soloComercial={SoloComercial}, soloContabilidad={SoloContabilidad} en {Segundos}s",
                dbContab, ejercicio, periodo, r.PolizasContabilidad, r.SoloComercial, r.SoloContabilidad, duracion);

            // totalDiferencias is the sum of both one-sided counts. For example, 3 vouchers only
            // in sales and 2 only in accounting give 5.
            return Ok(new
            {
                ok = true,
                dbContab,
                ejercicio,
                periodo,
                polizasContabilidad = r.PolizasContabilidad,
                soloComercial = r.SoloComercial,
                soloContabilidad = r.SoloContabilidad,
                totalDiferencias = r.SoloComercial + r.SoloContabilidad,
                duracionSegundos = Math.Round(duracion, 1),
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.EjecutarComparativo");
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
    }

    // ─────────────────────────────────────────────────────────────────────
    // GET /api/contabilidad/polizas
    // ─────────────────────────────────────────────────────────────────────
    /// <summary>
    /// Listado de pólizas con filtros concepto · fechas · ejercicio ·
    /// periodo · tipo · folio · orden y paginación (header X-Total-Count).
    /// </summary>
    [RequiresPermission("Contabilidad.Polizas")]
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
        [FromQuery] string orderDir = "DESC")
    {
        // Same paging rules as the comparison list: a bad size becomes 50, a non-positive page
        // becomes 1, and the offset is (page-1)*size.
        if (size <= 0 || size > 500) size = 50;
        if (page <= 0) page = 1;
        var offset = (page - 1) * size;

        try
        {
            PolizasPagina p = await ContabilidadComparativo.ListaPolizasAsync(
                _connectionString, fechaIni, fechaFin, ejercicio, periodo, tipo,
                folio, concepto, offset, size, orderBy, orderDir);

            // A null page means the voucher list view is absent, and the client gets the same 404
            // body as the catch for error 208.
            if (p is null)
                return NotFound(new { ok = false, error = "Vista no existe" });

            // Headers come from the first row's keys when rows are dictionaries, otherwise from
            // the helper's declared columns, so an empty result still carries its column list.
            List<string> cols = p.Filas.Count > 0 && p.Filas[0] is IDictionary<string, object?> d
                ? d.Keys.ToList()
                : p.Columnas;

            Response.Headers["X-Total-Count"] = p.Total.ToString();
            return Ok(new
            {
                ok = true,
                total = p.Total,
                page,
                size,
                orderBy = p.OrderCol,
                orderDir = p.OrderDir,
                columns = cols,
                rows = p.Filas
            });
        }
        catch (Microsoft.Data.SqlClient.SqlException sqlEx) when (sqlEx.Number == 208)
        {
            // The catch clauses run in order. Error 208 is handled first, any other SqlException
            // is logged with its error number, and non-SQL exceptions reach the last handler.
            _logger.LogWarning(sqlEx, "Vista {View} no existe", "vwLBSAccountingPolizasList");
            return NotFound(new { ok = false, error = "Vista no existe" });
        }
        catch (Microsoft.Data.SqlClient.SqlException sqlEx)
        {
            _logger.LogError(sqlEx, "ListarPolizas SqlException {Number}", sqlEx.Number);
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.ListarPolizas");
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
    }

    // ─────────────────────────────────────────────────────────────────────
    // GET /api/contabilidad/polizas/{polizaId}  — drill-down
    // ─────────────────────────────────────────────────────────────────────

    /// <summary>
    /// Cabecera + movimientos contables de UNA póliza (drill-down del grid).
    /// </summary>
    [RequiresPermission("Contabilidad.Polizas")]
    [HttpGet("polizas/{polizaId:long}")]
    public async Task<IActionResult> DetallePoliza(long polizaId)
    {
        try
        {
            PolizaDetalle r = await ContabilidadComparativo.ConsultaPolizaContableAsync(
                _connectionString, polizaId);

            // Each non-success state from the helper maps to its own status code. Anything else
            // counts as found, and only then are Cabecera's keys read to build the header column
            // list.
            return r.Estado switch
            {
                PolizaDetalleEstado.SinVista => NotFound(new { ok = false, error = "Vista no existe" }),
                PolizaDetalleEstado.SinClave => BadRequest(new { ok = false, error = "polizaId requerido" }),
                PolizaDetalleEstado.NoEncontrada => NotFound(new { ok = false, error = $"Póliza {polizaId} no encontrada" }),
                PolizaDetalleEstado.NoMapeable => StatusCode(500, new { ok = false, error = "Origen de la póliza no mapeable" }),
                _ => Ok(new
                {
                    ok = true,
                    polizaId,
                    cabecera = r.Cabecera,
                    cabeceraColumns = r.Cabecera.Keys.ToList(),
                    movimientos = r.Movimientos,
                    movimientosColumns = r.Movimientos.Count > 0
                        ? r.Movimientos[0].Keys.ToList()
                        : new List<string>()
                })
            };
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.DetallePoliza(polizaId={Id})", polizaId);
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
    }

    // ───────────────────────────────────────────────────────────────────
    // POST /api/contabilidad/sincronizar-poliza-crossdb/{polizaId}  — crossdb inverso
    // ───────────────────────────────────────────────────────────────────
    /// <summary>
    /// Sincroniza UNA póliza por el crossdb estándar. Antiforgery + permiso
    /// Contabilidad.Comparativo/Polizas.
    /// </summary>
    [RequiresPermission("Contabilidad.Polizas", "Contabilidad.Comparativo")]
    [HttpPost("sincronizar-poliza-crossdb/{polizaId:long}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SincronizarPolizaCrossDb(
        long polizaId,
        [FromQuery] string? dbContab = null,
        [FromQuery] int idUsuario = 1)
    {
        // The local reconciliation check runs before any work and is given no database name here.
        // A non-null message means refusal and is returned as 403. Exceptions from this check and
        // from the sync call below are not caught in this method.
        string? rechazo = await ContabilidadCrossDb.ValidarReconciliacionLocalAsync(HttpContext, null);
        if (rechazo is not null)
            return StatusCode(403, new { ok = false, error = rechazo });

        // The sync uses the commercial connection and the authenticated user's name. The dbContab
        // and idUsuario parameters of this action are not passed on.
        CrossDbSyncResult r = await ContabilidadComparativo.SincronizarPolizaAsync(
            _connectionString, polizaId, _logger,
            usuario: User?.Identity?.Name);

        // On failure the helper supplies both the status code and the message, so the HTTP status
        // depends entirely on HttpStatusHint.
        return r.Ok
            ? Ok(new
            {
                ok = true,
                polizaId,
                contabPolizaId = r.ContabPolizaId,
                folio = r.Folio,
                movimientos = r.Movimientos,
                guid = r.Guid,
            })
            : StatusCode(r.HttpStatusHint, new { ok = false, error = r.Error });
    }

    // ───────────────────────────────────────────────────────────────────
    // POST /api/contabilidad/sincronizar-pendientes-crossdb  — crossdb inverso masivo
    // ───────────────────────────────────────────────────────────────────
    /// <summary>Sincroniza masivamente las pólizas pendientes por el crossdb estándar.</summary>
    [RequiresPermission("Contabilidad.Polizas", "Contabilidad.Comparativo")]
    [HttpPost("sincronizar-pendientes-crossdb")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SincronizarPendientesCrossDb(
        [FromQuery] string? dbContab = null,
        [FromQuery] int limit = 100,
        [FromQuery] int idUsuario = 1,
        [FromQuery] int? ejercicioDesde = null)
    {
        // Resolución de la BD Contab = derivación del tenant, NUNCA un parámetro
        // del cliente.
        dbContab = await DerivarContabDbTenantAsync();
        // The client's dbContab is overwritten by the tenant's derived database before anything
        // else runs.
        if (String.IsNullOrWhiteSpace(dbContab))
            return BadRequest(new { ok = false, error = "Contabilidad no está configurada para este tenant" });

        // Unlike the single-voucher action, this check is given the derived database name. The
        // per-voucher calls below run the check again, with no database name.
        string? rechazo = await ContabilidadCrossDb.ValidarReconciliacionLocalAsync(HttpContext, dbContab);
        if (rechazo is not null)
            return StatusCode(403, new { ok = false, error = rechazo });

        // Ejercicio mínimo: el año anterior, o el que pida el cliente si es válido.
        int ejercicioReciente = DateTime.UtcNow.Year - 1;
        // The default minimum fiscal year is last year. A client value is accepted only from 1901
        // up to the current UTC year, so in year Y the value Y+1 falls back to Y-1, while 1901 and
        // Y are both kept.
        if (ejercicioDesde.HasValue && ejercicioDesde.Value >= 1901
            && ejercicioDesde.Value <= DateTime.UtcNow.Year)
        {
            ejercicioReciente = ejercicioDesde.Value;
        }

        // Whatever the client sends, the user id is always replaced by the system user constant.
        idUsuario = CONTAB_SIST_USER;

        // A limit of zero or less, or above 5000, falls back to 100 rather than being clamped. For
        // example, 6000 becomes 100.
        if (limit <= 0 || limit > 5000) limit = 100;

        try
        {
            // The helper returns at most limit voucher ids from fiscal year ejercicioReciente
            // onward. An empty list still yields 200 with all counts at zero.
            List<long> candidatos =
                await ContabilidadCrossDb.ListaCandidatosBacleBootcAsync(
                    _connectionString, limit, ejercicioReciente);

            // These counters cover every candidate, so exitos + fallos always equals procesadas.
            int sincronizados = 0;
            int fallidos = 0;
            List<object?> detalles = new();

            // Un fallo aislado no aborta el resto de los candidatos.
            foreach (long polizaId in candidatos)
            {
                try
                {
                    // Each voucher goes through the full single-voucher action in-process,
                    // including its refusal check. Its outcome is read back from the IActionResult
                    // it returns.
                    IActionResult r = await SincronizarPolizaCrossDb(polizaId, dbContab, idUsuario);
                    // r puede ser OkObjectResult (éxito) ó ObjectResult con StatusCode (razón de fallo)
                    if (r is OkObjectResult) { sincronizados++; detalles.Add(new { polizaId, ok = true }); }
                    else
                    {
                        fallidos++;
                        // Success is recognized only by the type OkObjectResult. Any other result
                        // counts as a failure, whatever its status code.
                        ObjectResult? ob = r as ObjectResult;
                        string? razon = null;
                        // The failing actions return anonymous objects, so the message is read by
                        // reflection from a property named "error". If the property is missing or
                        // not a string, razon stays null.
                        try { razon = ob?.Value?.GetType().GetProperty("error")?.GetValue(ob.Value) as string; }
                        catch (Exception) { razon = null; }
                        detalles.Add(new { polizaId, ok = false, status = ob?.StatusCode, error = razon });
                    }
                }
                catch (Exception ex)
                {
                    // An exception for one voucher is logged with its id and counted as a failure,
                    // and the loop carries on with the next candidate.
                    fallidos++;
                    _logger.LogError(ex, "PhpCallBacleBootcCrossDBAccept falló para polizaId={PolizaId}", polizaId);
                    detalles.Add(new { polizaId, ok = false, error = "Error del servidor" });
                }
            }

            // The per-voucher details come back in candidate order, together with the totals.
            return Ok(new
            {
                ok = true,
                procesadas = candidatos.Count,
                exitos = sincronizados,
                fallos = fallidos,
                detalles,
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en ContabilidadController.SincronizarPendientesCrossDb");
            return StatusCode(500, new { ok = false, error = "Error del servidor. Intente de nuevo." });
        }
    }

    /// <summary>
    /// Resuelve la BD de Contabilidad derivada del tenant.
    /// </summary>
    private Task<string?> DerivarContabDbTenantAsync() => ContabilidadComparativo.ObtenerContabDbTenantAsync(_connectionString, _logger);
}
