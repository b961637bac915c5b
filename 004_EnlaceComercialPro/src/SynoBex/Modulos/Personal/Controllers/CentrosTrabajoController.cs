/*
 * Exposes the HR endpoints for the work-site catalogue and for each employee's dated history of
 * site assignments. Every action opens its own connection and first checks that the sites table
 * exists, answering 409 with a schema notice when it does not. Catalogue writes validate and
 * normalise input before touching the database. Assignment and period corrections run inside one
 * transaction guarded by a shared application lock. MoverPeriodoAsync and AlinearCentroActualAsync
 * keep the employee record's current site consistent with the open period. When the period table
 * is present, SincronizarAsync runs before reads and moves so that they see the synchronised
 * state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using SynoBex.Data.Sql;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Personal.Controllers;

/// <summary>
/// Class-level policy, staff requirement and the broad permission list apply to every action. Write
/// actions narrow the permission further with their own RequiresPermission attribute.
/// </summary>
[ApiController]
[Route("api/rrhh/centros")]
[Authorize(Policy = "Interno")]
[RequierePersonal]
[RequiresPermission("Nomina", "Empleados.Centros", "Empleados.Expedientes", "Empleados.Prestaciones")]
public class CentrosTrabajoController : ControllerBase
{
    /// <summary>
    /// Supplies the connection string; each request builds and disposes its own connections from
    /// it.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    private readonly ILogger<CentrosTrabajoController> _log;

    public CentrosTrabajoController(IPersonalConnectionAccessor cs, ICompanyContext empresa, ILogger<CentrosTrabajoController> log)
    { _cs = cs; _log = log; }

    /// <summary>
    /// Returns a new, unopened connection; every caller opens it and disposes it through a using
    /// declaration.
    /// </summary>
    private SqlConnection Db() => new(_cs.GetConexionIBC());
    /// <summary>
    /// Name recorded as the author of changes; unauthenticated or nameless identities are recorded
    /// as "sistema".
    /// </summary>
    private string Usuario => User.Identity?.Name ?? "sistema";
    private static Task<bool> TablaAsync(SqlConnection db) => DbSql.TableExistsAsync(db, Tablas.CentrosTrabajo);
    /// <summary>
    /// 409 tells the client that the schema is not installed yet, as opposed to a failed request.
    /// </summary>
    private IActionResult SinTabla() => StatusCode(409, new { mensaje = SchemaSql.AvisoPersonal });
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";
    /// <summary>
    /// Trims, collapses every whitespace run to one space, returns null when nothing is left and
    /// truncates to max characters. Example with max 5: "  Planta   Norte " becomes "Planta Norte",
    /// then "Plant".
    /// </summary>
    private static string Limpio(string s, int max) { s = (s ?? "").Trim(); s = System.Text.RegularExpressions.Regex.Replace(s, @"\s+", " "); if (s.Length == 0) return null; return s.Length <= max ? s : s[..max]; }

    // ----- Catálogo -----
    [HttpGet("")]
    public async Task<IActionResult> Lista()
    {
        // Unexpected errors are logged and answered with a generic 500 message, so exception
        // details never reach the client.
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // Runs before listing so the counts reflect synchronised assignments; with no
            // expediente id the synchronisation is not limited to one employee.
            await SincronizarAsync(db);
            var centros = (await CentrosDatos.ListaAsync(db)).ToList();
            // Counts of active and terminated employees with no site; null counts are reported as
            // zero.
            var (activos, bajas) = await CentrosDatos.SinCentroAsync(db);
            return Ok(new { centros, sinCentro = new { activos = activos ?? 0, bajas = bajas ?? 0 } });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al listar centros de trabajo"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <param name="estatus">Opcional. ACTIVO / BAJA: filtra que el empleado tenga un periodo con esa etiqueta vigente.</param>
    [HttpGet("{id:int}/empleados")]
    public async Task<IActionResult> Empleados(int id, [FromQuery] string estatus, [FromQuery] DateTime? fecha)
    {
        // With a date the site's headcount on that day comes from the period history; without one,
        // the current assignment is used, optionally filtered by status.
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // Any value other than ACTIVO or BAJA, including empty, becomes null, which means no
            // status filter. The dated branch below does not take this filter.
            estatus = (estatus ?? "").Trim().ToUpperInvariant();
            if (estatus is not (PeriodosSql.Activo or PeriodosSql.Baja)) estatus = null;
            // Con fecha: la plantilla del centro vigente en ese día, según los periodos registrados.
            if (fecha.HasValue && id > 0 && await PeriodosAsync(db))
                return Ok(await CentrosDatos.PersonalEnFechaAsync(db, id, fecha.Value.Date));
            return Ok(await CentrosDatos.PersonalAsync(db, id, estatus));
        }
        catch (Exception ex) { _log.LogError(ex, "Error al listar empleados del centro {Id}", id); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Etiquetas de cliente disponibles.</summary>
    [HttpGet("clientes")]
    public async Task<IActionResult> Clientes([FromQuery] string q)
    {
        // Client names come from the label catalogue, filtered by an optional search text limited
        // to 120 characters.
        try
        {
            q = Limpio(q, 120);
            using var db = new SqlConnection(_cs.GetConexionIBC());
            return Ok(await ComercialClientesDatos.BuscarAsync(db, q));
        }
        catch (Exception ex) { _log.LogError(ex, "Error al consultar clientes"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Historia de asignaciones de un empleado a centros de trabajo.</summary>
    [HttpGet("historial/{expedienteId:int}")]
    public async Task<IActionResult> Historial(int expedienteId)
    {
        // Returns the assignment history as stored by CentrosDatos, independent of the period
        // timeline.
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            return Ok(await CentrosDatos.HistorialAsync(db, expedienteId));
        }
        catch (Exception ex) { _log.LogError(ex, "Error al consultar historial del expediente {Id}", expedienteId); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Creates a site when Id is missing or not positive, otherwise updates it; every check that
    /// can fail without the database runs before any connection is opened.
    /// </summary>
    [HttpPost("guardar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> Guardar([FromBody] CentroDto d)
    {
        if (d == null) return BadRequest(new { mensaje = "Datos requeridos." });
        // Names are stored upper-cased, so the duplicate check below compares normalised names.
        var nombre = Limpio(d.Nombre, 200)?.ToUpperInvariant();
        if (nombre == null) return BadRequest(new { mensaje = "El nombre del centro de trabajo es obligatorio." });
        var reg = Limpio(d.RegistroPatronal, 20)?.ToUpperInvariant();
        // Employer registration is optional; when given it must be one letter and ten digits, for
        // example "A1234567890".
        if (reg != null && !System.Text.RegularExpressions.Regex.IsMatch(reg, @"^[A-Z]\d{10}$")) return BadRequest(new { mensaje = "El registro patronal debe ser de 11 caracteres (letra + 10 dígitos)." });
        // Coordenadas opcionales (solo si trae las dos).
        if ((d.Latitud == null) != (d.Longitud == null) || d.Latitud is < -90m or > 90m || d.Longitud is < -180m or > 180m)
            return BadRequest(new { mensaje = "Coordenadas inválidas (ej. 20.5, -100.0 y 90)." });
        // A missing radius passes this check; only values below 30 or above 50 000 metres are
        // rejected.
        if (d.RadioM is < 30 or > 50000)
            return BadRequest(new { mensaje = "El radio debe estar entre 30 y 50 000 metros." });
        // A zone left blank is stored as null below.
        var zona = (d.ZonaHoraria ?? "").Trim();
        if (!IanaHora.PerteneceAlCatalogo(zona)) return BadRequest(new { mensaje = "La zona horaria no es válida." });
        try
        {
            // El cliente solo puede ser una etiqueta del catálogo; se valida en el servidor.
            string cliente = null;
            // Only the catalogue id is trusted from the request; the stored client name is read
            // from the catalogue, and an unknown id is rejected.
            if (d.ClienteId is > 0)
            {
                using var dbCat = new SqlConnection(_cs.GetConexionIBC());
                cliente = await ComercialClientesDatos.NombreAsync(dbCat, d.ClienteId.Value);
                if (cliente == null) return BadRequest(new { mensaje = "El cliente seleccionado no existe." });
            }
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // Passing d.Id excludes the site being edited, so saving a site under its own name is
            // not a duplicate.
            if (await CentrosDatos.NombreOcupadoAsync(db, nombre, d.Id))
                return BadRequest(new { mensaje = "Ya existe un centro de trabajo con ese nombre." });
            // Coordinates are rounded to six decimals before being stored.
            var datos = new
            {
                id = d.Id, nombre, clienteId = d.ClienteId is > 0 ? d.ClienteId : null, clienteNombre = cliente,
                direccion = Limpio(d.Direccion, 300), responsable = Limpio(d.Responsable, 150),
                telefono = Limpio(d.Telefono, 30), turno = Limpio(d.Turno, 200),
                rp = reg, notas = Limpio(d.Notas, 500), activo = d.Activo, u = Usuario,
                lat = d.Latitud.HasValue ? Math.Round(d.Latitud.Value, 6) : (decimal?)null,
                lng = d.Longitud.HasValue ? Math.Round(d.Longitud.Value, 6) : (decimal?)null,
                radio = d.RadioM, gsp = d.GpsSinPrecision, zona = zona.Length > 0 ? zona : null
            };
            int id;
            // An update that affects no row means the id does not exist, which is answered with
            // 404 instead of inserting a new site.
            if (d.Id is > 0)
            {
                var n = await CentrosDatos.ActualizarAsync(db, datos);
                if (n == 0) return NotFound(new { mensaje = "El centro de trabajo no existe." });
                id = d.Id.Value;
            }
            else
                id = await CentrosDatos.InsertarAsync(db, datos);
            return Ok(new { ok = true, id, mensaje = "Centro de trabajo guardado." });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al guardar centro de trabajo"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Deletion is refused while the site is in use; the messages suggest deactivating the site
    /// instead.
    /// </summary>
    [HttpPost("{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> Eliminar(int id)
    {
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // Employees currently assigned block the deletion.
            if (await CentrosDatos.ContarPersonalAsync(db, id) > 0)
                return BadRequest(new { mensaje = "No se puede eliminar: hay empleados asignados a este centro. Desactívalo en lugar de eliminarlo." });
            // Past assignments in the period history also block it, which keeps those periods from
            // pointing at a missing site.
            if (await PeriodosAsync(db) && await PeriodosDatos.CentroUsadoAsync(db, id))
                return BadRequest(new { mensaje = "No se puede eliminar: el centro aparece en la historia de periodos de empleados. Desactívalo en lugar de eliminarlo." });
            var n = await CentrosDatos.EliminarAsync(db, id);
            return n != 0 ? Ok(new { ok = true, mensaje = "Centro de trabajo eliminado." }) : NotFound(new { mensaje = "El centro de trabajo no existe." });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al eliminar centro de trabajo {Id}", id); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Asigna (o quita) la zona horaria de un centro de trabajo. Se valida contra el catálogo IANA.</summary>
    [HttpPost("{id:int}/zona")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> Zona(int id, [FromBody] ZonaDto d)
    {
        // A missing body is treated like an empty zone, and an empty zone clears the site's zone.
        var zona = (d?.Zona ?? "").Trim();
        if (!IanaHora.PerteneceAlCatalogo(zona)) return BadRequest(new { mensaje = "La zona horaria no es válida." });
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // A zero row count means the site id does not exist.
            var n = await CentrosDatos.ZonaAsync(db, id, zona.Length > 0 ? zona : null, Usuario);
            if (n == 0) return NotFound(new { mensaje = "El centro de trabajo no existe." });
            // Logged at warning level so zone changes stand out in the log, together with the user
            // who made them.
            _log.LogWarning("{Usuario} asignó la zona horaria del centro {Id}: {Zona}", Usuario, id, zona.Length > 0 ? zona : "(sin zona)");
            // The confirmation shows the current time in the new zone so the user can check it; a
            // cleared zone passes null.
            var ahora = IanaHora.AhoraEn(zona.Length > 0 ? zona : null);
            return Ok(new { ok = true, mensaje = $"Zona horaria actualizada. Hora local del centro: {ahora:HH:mm}." });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al asignar zona del centro {Id}", id); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Geocodifica la dirección del centro y devuelve los candidatos encontrados para que la persona elija.
    /// No guarda nada: solo rellena el formulario, y quien guarda es el botón Guardar de siempre.
    /// </summary>
    [HttpGet("geocodificar")]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> Geocodificar([FromQuery] string q, [FromServices] IHttpClientFactory http)
    {
        // A null result from the limiter is treated as an empty search and rejected before any
        // outside call.
        var consulta = Limpio(q, 300);
        if (consulta == null)
            return BadRequest(new { mensaje = "Escribe la dirección que quieres ubicar." });
        try
        {
            // Passes the request's abort token so the outside lookup stops when the browser
            // leaves.
            var lugares = await Geocodificador.BuscarAsync(http, consulta, HttpContext.RequestAborted);
            return Ok(lugares.Select(x => new { nombre = x.Nombre, lat = x.Lat, lng = x.Lng, tipo = x.Tipo }));
        }
        catch (OperationCanceledException) when (HttpContext.RequestAborted.IsCancellationRequested)
        {
            // Only cancellations caused by the client leaving land here; they are not logged.
            return StatusCode(499); // el navegador se fue (el cliente cerró o recargó la página): no es un error real
        }
        catch (Exception ex)
        {
            // Lookup failures are logged as warnings and reported as 502, since the failure comes
            // from the outside map service.
            _log.LogWarning(ex, "Falló la geocodificación de un centro de trabajo");
            return StatusCode(502, new { mensaje = "No se pudo consultar el mapa. Intenta más tarde o captura la latitud y longitud a mano." });
        }
    }

    // =====================================================================
    // Asignación, movimiento y línea de tiempo de empleados por centro de trabajo.
    // Asignar o mover cierra el periodo vigente y abre uno nuevo (MoverPeriodoAsync + PeriodosDatos), en una transacción.
    // =====================================================================

    private static Task<bool> PeriodosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx = null)
        => PeriodosDatos.ExisteTablaAsync(db, tx);

    /// <summary>Bloqueo de aplicación dentro de la transacción para que dos capturas no muevan periodos a la vez.</summary>
    private static async Task<bool> BloqueoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx)
        => await DbSql.BloqueoAplicacionAsync(db, tx, "rrhh_periodos", 10000) >= 0;

    /// <summary>¿Se puede modificar el historial de la línea de tiempo?</summary>
    private bool PuedeEditarPeriodos() => NominaAcceso.EsAdmin(User)
        || User.IsInRole("Empleados.Centros")
        || User.IsInRole("Empleados.Prestaciones");

    /// <summary>
    /// Does nothing when the period table is absent; the optional transaction lets callers
    /// synchronise inside their own locked transaction.
    /// </summary>
    private async Task SincronizarAsync(System.Data.IDbConnection db, int? expedienteId = null, System.Data.IDbTransaction tx = null)
    {
        if (await PeriodosAsync(db, tx))
            await PeriodosDatos.SincronizarAsync(db, expedienteId, tx);
    }

    /// <summary>
    /// Day-first format used in the validation messages shown to users.
    /// </summary>
    private static string F(DateTime d) => d.ToString("dd/MM/yyyy");

    /// <summary>
    /// Request body for creating or editing a site; every text field is cleaned by Limpio before
    /// storage.
    /// </summary>
    public sealed class CentroDto
    {
        public int? Id { get; set; }
        public string Nombre { get; set; }
        public int? ClienteId { get; set; }
        public string Direccion { get; set; }
        public string Responsable { get; set; }
        public string Telefono { get; set; }
        public string Turno { get; set; }
        public string RegistroPatronal { get; set; }
        public string Notas { get; set; }
        /// <summary>
        /// Defaults to true, so a request that omits the flag saves an active site.
        /// </summary>
        public bool Activo { get; set; } = true;
        public decimal? Latitud { get; set; }
        public decimal? Longitud { get; set; }
        public int? RadioM { get; set; }
        public bool GpsSinPrecision { get; set; }
        public string ZonaHoraria { get; set; }
    }

    /// <summary>
    /// Request body for the zone endpoint; a blank zone clears the site's zone.
    /// </summary>
    public sealed class ZonaDto { public string Zona { get; set; } }

    /// <summary>
    /// Batch move request: a CentroId that is missing or not positive means "no site".
    /// </summary>
    public sealed class AsignarDto { public List<int> Expedientes { get; set; } public int? CentroId { get; set; } public string Motivo { get; set; } public DateTime? Fecha { get; set; } }

    /// <summary>
    /// One row of an employee's period history; a null FechaFin marks the open, current period.
    /// </summary>
    private sealed class PeriodoFila
    {
        public int Id { get; set; }
        public int CentroTrabajoId { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime? FechaFin { get; set; }
    }

    /// <summary>
    /// Employee row read inside the transaction; CentroTrabajoId is the current site on the record
    /// and Estatus tells active from terminated.
    /// </summary>
    private sealed class ExpedienteFila
    {
        public int Id { get; set; }
        public string NombreCompleto { get; set; }
        public int? CentroTrabajoId { get; set; }
        public DateTime? FechaIngreso { get; set; }
        public DateTime? FechaBaja { get; set; }
        public string Estatus { get; set; }
    }

    /// <summary>
    /// Raised by MoverPeriodoAsync to reject one employee's move; Asignar turns it into a rollback
    /// of the whole batch and a 400 answer.
    /// </summary>
    private sealed class MovimientoInvalidoException : Exception
    {
        public MovimientoInvalidoException(string m) : base(m) { }
    }

    /// <summary>Asigna (o mueve) uno o varios empleados a un centro. Todo el lote va en UNA transacción: si un
    /// empleado no se puede mover, no se mueve ninguno.</summary>
    [HttpPost("asignar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> Asignar([FromBody] AsignarDto d)
    {
        // Ignores ids that are zero or negative, removes duplicates and caps the batch at 500
        // employees.
        var expedientes = (d?.Expedientes ?? new List<int>()).Where(x => x > 0).Distinct().Take(500).ToList();
        if (expedientes.Count == 0) return BadRequest(new { mensaje = "No seleccionaste a ningún empleado." });
        // A missing or non-positive CentroId means the employees are left without a site.
        int? centro = d.CentroId is > 0 ? d.CentroId : null; // null => sin centro
        var motivo = Limpio(d.Motivo, 300);
        var hoy = DateTime.Today;
        // The move date defaults to today and may lie at most 15 years back; the time of day is
        // dropped.
        var fecha = (d.Fecha ?? hoy).Date;
        if (fecha > hoy) return BadRequest(new { mensaje = "La fecha de movimiento no puede ser futura." });
        if (fecha < hoy.AddYears(-15)) return BadRequest(new { mensaje = "La fecha de movimiento es demasiado antigua." });
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            // Read before the transaction starts; when the period table is absent only the
            // assignment record is moved.
            var conPeriodos = await PeriodosAsync(db);
            using var tx = db.BeginTransaction();
            // Without the lock another move could change the same periods at the same time, so the
            // request is refused with 423 instead of waiting.
            if (!await BloqueoAsync(db, tx))
                return StatusCode(423, new { mensaje = "Otro usuario está modificando periodos en este momento. Intenta de nuevo." });
            if (centro.HasValue && !await CentrosDatos.ExisteActivoAsync(db, tx, centro.Value)) return BadRequest(new { mensaje = "El centro de trabajo seleccionado no existe." });
            // Synchronises each employee inside the transaction so the rows read next reflect it.
            if (conPeriodos)
                foreach (var id in expedientes)
                    await SincronizarAsync(db, id, tx);
            var lista = (await PeriodosDatos.ExpedientesAsync<ExpedienteFila>(db, tx, expedientes)).ToList();
            var movidos = 0;
            try
            {
                foreach (var e in lista)
                {
                    // Null and zero both mean "no site" here, so an employee with no site who is
                    // sent to no site is skipped and not counted.
                    if (e.CentroTrabajoId.GetValueOrDefault() == centro.GetValueOrDefault()) continue; // ya está donde se le quiere poner
                    if (conPeriodos) await MoverPeriodoAsync(db, tx, e, centro, fecha, motivo);
                    // Moves the record after the period change, in the same transaction, so both
                    // stay consistent or roll back together.
                    await CentrosDatos.CambiarCentroAsync(db, tx, e.Id, e.CentroTrabajoId, centro, Usuario, motivo, fecha);
                    movidos++;
                }
            }
            catch (MovimientoInvalidoException ex) { tx.Rollback(); return BadRequest(new { mensaje = ex.Message }); }
            // Commits only after every employee passed; any other exception skips the commit and
            // ends in the 500 handler.
            tx.Commit();
            return movidos == 0
                 ? Ok(new { ok = true, mensaje = "Ningún empleado cambió de centro." })
                 : Ok(new { ok = true, mensaje = movidos == 1 ? "Empleado movido." : $"{movidos} empleados movidos.", fecha = fecha.ToString("yyyy-MM-dd") });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al asignar centro de trabajo"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Cierra el periodo vigente del empleado y abre el del nuevo centro. Si el movimiento cae el mismo día
    /// en que empezó el vigente, se reemplaza ese periodo en lugar de dejar uno de duración cero.</summary>
    private async Task MoverPeriodoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, ExpedienteFila e, int? centro, DateTime fecha, string motivo)
    {
        // Name used in error messages so the user can see which employee in the batch blocked the
        // move.
        var nombre = e.NombreCompleto ?? "Expediente " + e.Id;
        var periodos = (await PeriodosDatos.DeExpedienteAsync<PeriodoFila>(db, tx, e.Id)).ToList();
        var usuario = Usuario;

        // Terminated employees get no new period; only the site of their last period is corrected,
        // and a move to "no site" leaves it untouched.
        if (string.Equals(e.Estatus, PeriodosSql.Baja, StringComparison.OrdinalIgnoreCase))
        {
            // Empleado dado de baja: solo se corrige el centro de su último periodo.
            var ultimo = periodos.LastOrDefault();
            if (ultimo != null && centro.HasValue)
                await PeriodosDatos.CambiarPlantaAsync(db, tx, ultimo.Id, centro.Value, usuario);
            return;
        }

        // A move dated before the hire date is rejected for the whole batch.
        if (e.FechaIngreso.HasValue && fecha < e.FechaIngreso.Value.Date)
            throw new MovimientoInvalidoException(nombre + ": la fecha del movimiento es anterior a su ingreso (" + F(e.FechaIngreso.Value) + ").");

        // The current period is the last one without an end date.
        var vigente = periodos.LastOrDefault(p => !p.FechaFin.HasValue);
        if (vigente != null)
        {
            if (fecha < vigente.FechaInicio)
                throw new MovimientoInvalidoException(nombre + ": la fecha del movimiento es anterior al inicio de su periodo vigente (" + F(vigente.FechaInicio) + ").");
            // A move on the first day of the current period would leave a zero-day period, so that
            // period is rewritten instead of closed.
            if (fecha == vigente.FechaInicio)
            {
                // The period that ended the day before the current one began. Example: A ended on
                // 31 March and B started on 1 April; moving back to A's site on 1 April deletes B
                // and reopens A.
                var previo = periodos
                    .Where(p => p.FechaFin.HasValue && p.FechaFin.Value == fecha.AddDays(-1))
                    .OrderByDescending(p => p.FechaInicio)
                    .FirstOrDefault();
                // Moving to no site on that day, or back to the previous site, deletes the current
                // period. Any other site simply replaces the current period's site.
                if (!centro.HasValue || (previo != null && previo.CentroTrabajoId == centro.Value))
                {
                    await PeriodosDatos.BorrarAsync(db, tx, vigente.Id);
                    // With no target site this comparison is false, so nothing is reopened and the
                    // employee ends up without an open period.
                    if (previo != null && previo.CentroTrabajoId == centro)
                        await PeriodosDatos.ReabrirAsync(db, tx, previo.Id, usuario);
                }
                else
                    await PeriodosDatos.CorregirAbiertoAsync(db, tx, vigente.Id, centro.Value, motivo, usuario);
                return;
            }
            // The current period ends the day before the move. Example: open since 10 January,
            // moved on 15 March, it closes on 14 March and the new one starts on 15 March.
            await PeriodosDatos.CerrarAsync(db, tx, vigente.Id, fecha.AddDays(-1), usuario);
        }
        else
        {
            // With no open period, the new one must start after the latest end date; with no
            // closed periods DateTime.MinValue lets any date pass.
            var ultimoFin = periodos.Where(p => p.FechaFin.HasValue).Select(p => p.FechaFin.Value).DefaultIfEmpty(DateTime.MinValue).Max();
            if (centro.HasValue && fecha <= ultimoFin)
                throw new MovimientoInvalidoException(nombre + ": la fecha del movimiento debe ser posterior al fin de su último periodo (" + F(ultimoFin) + ").");
        }

        // A move to no site only closes or removes periods; it opens nothing.
        if (centro.HasValue)
            await PeriodosDatos.AbrirMovimientoAsync(db, tx, e.Id, centro.Value, fecha, motivo, usuario);
    }

    /// <summary>Línea de tiempo de un empleado: sus datos, todos los periodos registrados y el catálogo de centros.</summary>
    [HttpGet("periodos/{expedienteId:int}")]
    public async Task<IActionResult> Periodos(int expedienteId)
    {
        // Answers with the employee's data, every period and the site catalogue for the timeline
        // editor.
        try
        {
            using var db = Db();
            await db.OpenAsync();
            // Needs both the sites table and the period table; either one missing gives the same
            // 409.
            if (!await TablaAsync(db) || !await PeriodosAsync(db)) return SinTabla();
            // Synchronising first keeps the timeline in step with the employee's current
            // assignment.
            await SincronizarAsync(db, expedienteId);
            var ex = await PeriodosDatos.ExpedienteAsync<ExpedienteFila>(db, expedienteId, null);
            if (ex == null) return NotFound(new { mensaje = "El empleado no existe." });
            var periodos = await PeriodosDatos.ListaAsync(db, expedienteId);
            var centros = await CentrosDatos.ActivosAsync(db);
            // puedeEditar only tells the client whether to enable editing; the write endpoints
            // carry their own permission attributes.
            return Ok(new
            {
                expediente = new { id = ex.Id, nombre = ex.NombreCompleto, estatus = ex.Estatus, ingreso = ex.FechaIngreso, baja = ex.FechaBaja, centroId = ex.CentroTrabajoId },
                periodos, centros, puedeEditar = PuedeEditarPeriodos()
            });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al consultar línea de tiempo del expediente {Id}", expedienteId); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>
    /// Request body for editing a period when Id is positive, or adding a closed one otherwise; Fin
    /// null is allowed only for the open period.
    /// </summary>
    public sealed class PeriodoDto { public int? Id { get; set; } public int ExpedienteId { get; set; } public int CentroId { get; set; } public DateTime? Inicio { get; set; } public DateTime? Fin { get; set; } public string Motivo { get; set; } }

    /// <summary>Corrige un periodo de la historia o agrega uno cerrado, revalidando que no se empalme con otro
    /// periodo del mismo empleado ni lo deje sin vigente.</summary>
    [HttpPost("periodos/guardar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> GuardarPeriodo([FromBody] PeriodoDto d)
    {
        // Employee, site and start date are mandatory; dates are compared as dates only.
        if (d == null || d.ExpedienteId <= 0 || d.CentroId <= 0 || d.Inicio == null)
            return BadRequest(new { mensaje = "Datos requeridos." });
        var inicio = d.Inicio.Value.Date;
        var fin = d.Fin?.Date;
        var hoy = DateTime.Today;
        // Neither date may be in the future; the start may lie at most 15 years back, and the end
        // may not come before the start.
        if (inicio > hoy || (fin.HasValue && fin.Value > hoy)) return BadRequest(new { mensaje = "Las fechas no pueden ser futuras." });
        if (fin.HasValue && fin.Value < inicio) return BadRequest(new { mensaje = "La fecha fin no puede ser anterior a la de inicio." });
        if (inicio < hoy.AddYears(-15)) return BadRequest(new { mensaje = "La fecha de inicio es demasiado antigua." });
        var motivo = Limpio(d.Motivo, 300);

        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db) || !await PeriodosAsync(db)) return SinTabla();
            // Same lock as Asignar, so a correction and a move can never change one employee's
            // periods at the same time.
            using var tx = db.BeginTransaction();
            if (!await BloqueoAsync(db, tx))
                return StatusCode(423, new { mensaje = "Otro usuario está modificando periodos en este momento. Intenta de nuevo." });
            // Synchronised inside the transaction before the employee and period checks run.
            await SincronizarAsync(db, d.ExpedienteId, tx);
            var e = await PeriodosDatos.ExpedienteAsync<ExpedienteFila>(db, d.ExpedienteId, tx);
            if (e == null) return NotFound(new { mensaje = "El empleado no existe." });
            if (!await CentrosDatos.ExisteAsync(db, d.CentroId, tx)) return BadRequest(new { mensaje = "El centro de trabajo seleccionado no existe." });

            PeriodoFila actual = null;
            if (d.Id is > 0)
            {
                // The lookup includes the employee id, so a period belonging to another employee
                // is reported as not found.
                actual = await PeriodosDatos.ObtenerAsync<PeriodoFila>(db, tx, d.Id.Value, d.ExpedienteId);
                if (actual == null) return NotFound(new { mensaje = "El periodo no existe." });
            }
            // ¿Este periodo es el vigente (abierto)?
            bool esVigente = actual != null && actual.FechaFin == null;
            // The open period keeps no end date; closing it is done through a move so that a new
            // period opens at the same time.
            if (esVigente && fin.HasValue)
                return BadRequest(new { mensaje = "No se puede dejar al empleado sin un periodo vigente: para cerrarlo, registra un movimiento a otro centro." });
            // New periods and edits to closed periods must carry an end date, because only one
            // open period may exist.
            if (!esVigente && !fin.HasValue)
                return BadRequest(new { mensaje = "Un periodo cerrado ya anterior debe tener fecha fin capturada." });
            // An open end is compared as if it ran to Infinito; d.Id is passed so the period being
            // edited does not clash with itself.
            if (await PeriodosDatos.SeEncimanAsync(db, tx, d.ExpedienteId, d.Id, inicio, fin ?? Infinito, Infinito))
                return BadRequest(new { mensaje = "El periodo se empalma con otro periodo del empleado." });

            var usuario = Usuario;
            if (actual != null)
                await PeriodosDatos.ActualizarAsync(db, tx, actual.Id, d.CentroId, inicio, fin, motivo, usuario);
            else
                await PeriodosDatos.InsertarManualAsync(db, tx, d.ExpedienteId, d.CentroId, inicio, fin, motivo, usuario);
            // After the change the open period may point at a different site than the employee
            // record, so the record is realigned in the same transaction.
            await AlinearCentroActualAsync(db, tx, e, motivo);
            tx.Commit();
            return Ok(new { ok = true, mensaje = "Periodo guardado." });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al guardar periodo"); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Borra un periodo cerrado capturado por error. El periodo vigente no se puede borrar.</summary>
    [HttpPost("periodos/{id:int}/eliminar")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("Nomina", "Empleados.Centros")]
    public async Task<IActionResult> EliminarPeriodo(int id)
    {
        // Only closed periods can be deleted, under the same lock used for moves and edits.
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db) || !await PeriodosAsync(db)) return SinTabla();
            using var tx = db.BeginTransaction();
            if (!await BloqueoAsync(db, tx))
                return StatusCode(423, new { mensaje = "Otro usuario está modificando periodos en este momento. Intenta de nuevo." });
            // An expedienteId of zero means the period id was not found.
            var (expedienteId, fin) = await PeriodosDatos.ParaEliminarAsync(db, tx, id);
            if (expedienteId == 0) return NotFound(new { mensaje = "El periodo no existe." });
            // A period whose employee cannot be read raises an exception, which ends in the
            // generic 500 handler without a commit.
            var e = await PeriodosDatos.ExpedienteAsync<ExpedienteFila>(db, expedienteId, tx)
                    ?? throw new InvalidOperationException("El expediente del periodo no existe.");
            // Deleting the open period would leave the employee without a current assignment, so a
            // move is required instead.
            if (!fin.HasValue) return BadRequest(new { mensaje = "No se puede eliminar el periodo vigente; registra un movimiento a otro centro." });

            await PeriodosDatos.EliminarAsync(db, tx, id);
            // Deleting a period can change which site counts as current, so the employee record is
            // realigned.
            await AlinearCentroActualAsync(db, tx, e, "Periodo eliminado");
            tx.Commit();
            return Ok(new { ok = true, mensaje = "Periodo eliminado." });
        }
        catch (Exception ex) { _log.LogError(ex, "Error al eliminar periodo {Id}", id); return StatusCode(500, new { mensaje = MsgError }); }
    }

    /// <summary>Si el centro del periodo vigente ya no coincide con el del expediente, se registra el movimiento
    /// para alinearlos.</summary>
    private async Task AlinearCentroActualAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, ExpedienteFila e, string motivo)
    {
        // The terminated flag is passed on so the current-site lookup can take terminated
        // employees into account.
        var baja = string.Equals(e.Estatus, PeriodosSql.Baja, StringComparison.OrdinalIgnoreCase);
        var vigente = await PeriodosDatos.CentroVigenteAsync(db, tx, e.Id, baja);
        // Records a move only when a current site exists and differs from the record's site, with
        // no move date. The user's motivo is appended to the fixed adjustment text when there is
        // one.
        if (vigente.HasValue && vigente != e.CentroTrabajoId)
            await CentrosDatos.CambiarCentroAsync(db, tx, e.Id, e.CentroTrabajoId, vigente, Usuario,
                "Ajuste por corrección de periodos" + (motivo != null ? ": " + motivo : ""), null);
    }

    /// <summary>
    /// Stands for an open end date in the overlap check, so an open period counts as lasting
    /// indefinitely.
    /// </summary>
    private static readonly DateTime Infinito = new(9999, 12, 31);
}
