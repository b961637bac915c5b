/*
 * Serves the internal payroll supervisor screen for the payroll company resolved from the
 * signed-in user's context. Every data action first checks that a company is resolved, then opens
 * a fresh connection built from that company's connection string. Reads return departments, leader
 * candidates or one department's employees as JSON. Writes run inside one transaction that commits
 * only after every step succeeds.
 */
using System.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Nomina.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

/// <summary>
/// Controlador del módulo Supervisores (N) de nómina.
/// Interno; la empresa de nómina se resuelve del contexto del usuario
/// (INominaCompanyContext). Define y asigna supervisores a los empleados por departamento.
/// </summary>
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_NOMINA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("Nomina.Supervisores")]
[Route("nomina/supervisores")]
public class SupervisoresController : Controller
{
    // ---------- Payloads ----------
    public record AsignItem(int idempleado, int idLider);
    /// <summary>
    /// Request body for batch saves; each item pairs an employee id with the leader to set.
    /// </summary>
    public record AsignarReq(List<AsignItem> items);

    private const string ERR_NO_SELECCION = "no hay empresa de nómina seleccionada";
    /// <summary>
    /// Upper bound on items per request, checked before any database work.
    /// </summary>
    private const int MaxCambiosPorLote = 2000;

    /// <summary>
    /// Supplies the resolved flag and the connection string used by every action.
    /// </summary>
    private readonly INominaCompanyContext _tenant;

    public SupervisoresController(INominaCompanyContext tenant) { _tenant = tenant; }

    // Reutilizamos la connection string de nómina para abrir el contexto CPQ.
    private SqlConnection Cpq()
    {
        // Copies the tenant connection string as configured; each call
        // returns a new, unopened connection.
        var cs = new SqlConnectionStringBuilder(_tenant.ConnectionString).ConnectionString;
        return new SqlConnection(cs);
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        // Marks the page as the payroll module before rendering it.
        ViewData["Modulo"] = "Nomina";
        return View("~/Modulos/Nomina/Views/Supervisores/Index.cshtml");
    }

    /// <summary>Departamentos con sus personas y los candidatos a líder.</summary>
    [HttpGet("data")]
    public async Task<IActionResult> Data()
    {
        // Without a resolved company there is no connection string to open, so the request stops
        // here.
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        using var cn = Cpq();
        await cn.OpenAsync();
        // Both queries share one open connection, and results are returned together in a single
        // JSON object.
        var deps = await SupervisoresDatos.DepartamentosAsync(cn);
        var lideres = await SupervisoresDatos.CandidatosAsync(cn);
        return Json(new { departamentos = deps, candidatos = lideres });
    }

    /// <summary>Empleados de un departamento.</summary>
    [HttpGet("empleados")]
    public async Task<IActionResult> Empleados(int dep)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        using var cn = Cpq();
        await cn.OpenAsync();
        // The dep value is passed through unchecked, so which employees come back is decided
        // entirely by the data call.
        return Json(await SupervisoresDatos.EmpleadosAsync(cn, dep));
    }

    /// <summary>
    /// Guarda cambios masivos. Si idLider == idempleado (auto) o &lt; 0 ⇒ se limpia (líder 0);
    /// en otro caso se asigna el líder indicado. Transaccional.
    /// </summary>
    [ValidateAntiForgeryToken]
    [HttpPost("asignar")]
    public async Task<IActionResult> Asignar([FromBody] AsignarReq req)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        // A null body, null list or empty list is rejected before any connection is opened.
        if (req?.items == null || req.items.Count == 0)
            return BadRequest(new { error = "No hay cambios que aplicar." });
        if (req.items.Count > MaxCambiosPorLote)
            return BadRequest(new { error = $"El lote excede el máximo de {MaxCambiosPorLote:N0} cambios." });

        // Items with idempleado of 0 or less are dropped, and clear requests become leader 0. For
        // example, (7,7) and (7,-1) both become (7,0), (7,12) stays (7,12), and (0,5) is removed.
        var cambios = req.items.Where(it => it.idempleado > 0)
            .Select(it => (idemp: it.idempleado, lider: (it.idLider == it.idempleado || it.idLider < 0) ? 0 : it.idLider))
            .ToList();

        using var conn = Cpq();
        await conn.OpenAsync();
        // Validation and writes share this transaction, so no change is committed unless the whole
        // batch passes.
        using var tx = (SqlTransaction)await conn.BeginTransactionAsync();

        // Validar TODOS los líderes ANTES de cualquier escritura: cada idLider>0 debe ser
        // un candidato elegible vigente. Falla el lote completo ⇒ ninguna fila se persiste
        // (evita asignaciones con líder inválido).
        var lideres = cambios.Select(c => c.lider).Where(l => l > 0).Distinct().ToList();
        // Leader 0 means clear, so only positive distinct ids are checked, each one once.
        var invalidos = await SupervisoresDatos.LideresInexistentesAsync(conn, lideres, tx);
        if (invalidos.Count > 0)
        {
            // Returning here disposes the uncommitted transaction, which rolls it back; the
            // message lists at most five offending ids.
            return BadRequest(new { error = $"Líder(es) inválido(s) o no elegibles: {string.Join(", ", invalidos.Take(5))}. No se aplicó ningún cambio." });
        }

        int cambiados = 0;
        // Assignments run one by one in request order, and the counts they return are summed into
        // the response.
        foreach (var c in cambios)
        {
            cambiados += await SupervisoresDatos.AsignarAsync(conn, tx, c.idemp, c.lider);
        }
        // Commit runs only after every assignment call returns; an exception before this point
        // leaves the batch uncommitted.
        tx.Commit();
        return Json(new { ok = true, cambiados });
    }

    /// <summary>Resetea el catálogo de supervisión.</summary>
    [ValidateAntiForgeryToken]
    [HttpPost("reset")]
    public async Task<IActionResult> Reset()
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        using var cn = Cpq();
        await cn.OpenAsync();
        // The reset is committed as a single transaction, and its returned row count is reported
        // as limpiados.
        using var tx = (SqlTransaction)await cn.BeginTransactionAsync();
        var filas = await SupervisoresDatos.LimpiarAsync(cn, tx);
        tx.Commit();
        return Json(new { ok = true, limpiados = filas });
    }
}
