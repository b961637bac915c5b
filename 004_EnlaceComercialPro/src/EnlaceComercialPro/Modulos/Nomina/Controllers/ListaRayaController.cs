/*
 * Serves a payroll register for one calculation ID: it reads the calculation's detail records and
 * pivots them into one row per employee. The earnings (P) and deduction (D) concepts that occur
 * become sorted columns. Datos returns that matrix as JSON, grouped by department with subtotals,
 * a grand total and the list of supervisors. Exportar applies the same loading plus an optional
 * supervisor filter and writes a flat .xlsx sheet. Every endpoint first checks that the tenant
 * context has a resolved company, then opens its own connection from that tenant's connection
 * string, so all reads run against the selected company's database.
 */
using System.Data.Common;
using System.Linq;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MiniExcelLibs;
using MiniExcelLibs.OpenXml;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

/// <summary>
/// Lista de raya: matriz empleado x concepto de un calculo (busqueda por ID),
/// agrupada por departamento, con conceptos P/D dinamicos como columnas y
/// exportacion a Excel.
/// </summary>
[Authorize(Policy = "Interno")]
[Route("nomina/lista-raya")]
[RequiresModule("MOD_NOMINA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("Nomina.ListaRaya")]
public class ListaRayaController : Controller
{
    /// <summary>
    /// Shared error text returned as a 400 by every data endpoint when the tenant context is not
    /// resolved.
    /// </summary>
    private const string ERR_NO_SELECCION = "no hay empresa de nómina seleccionada";
    private readonly INominaCompanyContext _tenant;

    public ListaRayaController(INominaCompanyContext tenant) => _tenant = tenant;

    /// <summary>
    /// Builds a new, unopened connection from the tenant's connection string as configured;
    /// callers own it and dispose it with using.
    /// </summary>
    private SqlConnection Cpq()
    {
        return new SqlConnection(_tenant.ConnectionString);
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        ViewData["Title"] = "Lista de raya";
        return View("~/Modulos/Nomina/Views/ListaRaya.cshtml");
    }

    // ---- logica compartida ---------------------------------------------------

    private static decimal R2(decimal v) => decimal.Round(v, 2, MidpointRounding.AwayFromZero);

    /// <summary>Deducciones informativas (no restan del neto); algunas solo aplican si existe la D49.</summary>
    private static bool EsDeduccionInformativa(int num, bool hasD49) => num switch
    {
        5 or 6 or 11 or 27 => true,
        49 or 32 => hasD49,
        123 or 536 or 589 or 590 => true,
        _ => false,
    };

    /// <summary>
    /// One dynamic column: key is the type letter plus the concept number (for example "P1" or
    /// "D49"), and it matches the keys of the per-employee value dictionaries.
    /// </summary>
    public record ConceptoCol(string key, char tipo, int numero, string descripcion);

    /// <summary>
    /// One employee row; valores holds per-concept amounts keyed like ConceptoCol.key and left
    /// unrounded, while the three totals are rounded to two decimals.
    /// </summary>
    private record FilaEmpleado(string codigo, string nombre, int numDepto, string departamento,
        decimal? diasPag, decimal? diasTrab,
        Dictionary<string, decimal> valores, decimal totalPerc, decimal totalDeduc, decimal neto,
        int idLider, string jefe);

    /// <summary>Conceptos presentes en el calculo + las filas empleado x concepto + jefe por empleado.</summary>
    private async Task<(ConceptoCol[] colsP, ConceptoCol[] colsD, List<FilaEmpleado> filas)> CargarAsync(
        SqlConnection db, int id, int[]? deptos)
    {
        // Whether D49 exists decides whether D49 and D32 count as informative, so it must be known
        // before any deduction is classified.
        var hasD49 = await NominaEngineService.TieneD49Async(db, id);

        // Materialized because the records are walked twice: once to collect columns and once to
        // build employee rows.
        var registros = (await NominaEngineService.LeerDetallesAsync(db, id, deptos)).ToList();

        var conceptos = new Dictionary<string, ConceptoCol>();
        foreach (var c in registros)
        {
            // Only the first non-blank character of the type decides the category, so a padded
            // value such as "P " still counts as an earning.
            char tipo = ((string)c.TIPO_CONCEPTO).Trim()[0];
            int num = (int)c.NUM_CONCEPTO;
            if (tipo != 'P' && tipo != 'D') continue;
            // Informative deductions never become columns; for example, with hasD49 false, D49 is
            // an ordinary column, and with it true, D49 is skipped.
            if (tipo == 'D' && EsDeduccionInformativa(num, hasD49)) continue;
            var k = $"{tipo}{num}";
            // The first record seen for a key supplies the column description; later duplicates
            // are ignored.
            if (!conceptos.ContainsKey(k)) conceptos[k] = new ConceptoCol(k, tipo, num, (string)c.DESCRIPCION);
        }

        // Columns are ordered by concept number within each type, which fixes the column order of
        // both the JSON and the export.
        var colsP = conceptos.Values.Where(c => c.tipo == 'P').OrderBy(c => c.numero).ToArray();
        var colsD = conceptos.Values.Where(c => c.tipo == 'D').OrderBy(c => c.numero).ToArray();

        var filas = new List<FilaEmpleado>();
        // Rows are grouped by NSS, so an employee with many concept records yields exactly one
        // row.
        foreach (var g in registros.GroupBy(r => (string)r.NSS_EMPLEADO))
        {
            // Name, department, days and supervisor are taken from the employee's first record.
            var e = g.First();
            var valores = new Dictionary<string, decimal>();
            decimal tp = 0, td = 0, neto = 0;
            foreach (var r in g)
            {
                char tp2 = ((string)r.TIPO_CONCEPTO).Trim()[0];
                int num = (int)r.NUM_CONCEPTO;
                decimal imp = Convert.ToDecimal(r.IMPORTE);
                if (tp2 == 'P')
                {
                    tp += imp;
                    var k = $"P{num}";
                    // Repeated records of the same concept are summed into one cell, for example
                    // two P1 lines of 100 and 50 give P1 = 150.
                    valores[k] = valores.GetValueOrDefault(k) + imp;
                }
                else if (tp2 == 'D')
                {
                    // The same informative rule as the column pass, so totals and columns stay
                    // consistent: informative deductions neither appear nor reduce the deduction
                    // total.
                    if (!EsDeduccionInformativa(num, hasD49))
                    {
                        td += imp;
                        var k = $"D{num}";
                        valores[k] = valores.GetValueOrDefault(k) + imp;
                    }
                }
                else if (tp2 == 'I' && num == 0)
                {
                    neto += imp;
                }
            }
            int idLider = Convert.ToInt32(e.ID_EMPRESARIA);
            // A blank supervisor name is shown as "(sin jefe)"; the ID is kept as read, and IDs of
            // zero or less are treated as having no supervisor later on.
            string jefe = !string.IsNullOrWhiteSpace((string)e.NOMBRE_EMPRESARIA)
                ? (string)e.NOMBRE_EMPRESARIA
                : "(sin jefe)";
            filas.Add(new FilaEmpleado((string)e.NSS_EMPLEADO, (string)e.NOMBRE, Convert.ToInt32(e.NUM_DEPTO),
                (string)e.DESCRIPCION_DEPTO,
                e.DIAS_PAGO == null ? null : Convert.ToDecimal(e.DIAS_PAGO),
                e.DIAS_TRAB == null ? null : Convert.ToDecimal(e.DIAS_TRAB),
                valores, R2(tp), R2(td), R2(neto), idLider, jefe));
        }
        // Rows come back in grouping order; callers sort by department and code themselves.
        return (colsP, colsD, filas);
    }

    /// <summary>
    /// Sums a set of rows into subtotal values and returns the row count; used for department
    /// subtotals and the grand total in both endpoints.
    /// </summary>
    private static (Dictionary<string, decimal> v, decimal tp, decimal td, decimal neto, int n)
        Agrega(IEnumerable<FilaEmpleado> g)
    {
        var v = new Dictionary<string, decimal>();
        decimal tp = 0, td = 0, neto = 0;
        int n = 0;
        foreach (var e in g)
        {
            n++;
            tp = tp + e.totalPerc;
            td = td + e.totalDeduc;
            neto = neto + e.neto;
            foreach (var (k, val) in e.valores)
                v[k] = v.GetValueOrDefault(k) + val;
        }
        // Totals are sums of already rounded employee totals and are rounded again; concept values
        // in v stay unrounded.
        return (v, R2(tp), R2(td), R2(neto), n);
    }

    /// <summary>
    /// Turns a comma list into department IDs: " 3, x,5" gives [3, 5], and input that is blank or
    /// has no valid entries gives null, which the loader treats as all departments.
    /// </summary>
    private static int[]? ParseDeptos(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return null;
        var ids = s.Split(',', StringSplitOptions.RemoveEmptyEntries)
            .Select(x => int.TryParse(x.Trim(), out var n) ? n : -1).Where(n => n != -1).ToArray();
        return ids.Length == 0 ? null : ids;
    }

    // ---- endpoints -----------------------------------------------------------

    /// <summary>Departamentos que participan en el calculo (para el filtro).</summary>
    [HttpGet("departamentos")]
    public async Task<IActionResult> Departamentos(int id)
    {
        // Checked before touching the database, since the connection string depends on the
        // resolved tenant.
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (id <= 0) return BadRequest(new { error = "ID_CALCULO inválido" });

        using var db = Cpq();
        await db.OpenAsync();
        // Returns the departments of the calculation so the front end can offer them as filter
        // choices.
        var deptos = await NominaEngineService.DepartamentosCalculoAsync(db, id);
        return Json(deptos);
    }

    /// <summary>
    /// Abre el calculo por ID: columnas (conceptos P/D dinamicos), filas
    /// empleado x concepto y totales. Opcionalmente filtra por departamentos
    /// (IDs separados por coma, vacio = todos).
    /// </summary>
    [HttpGet("datos")]
    public async Task<IActionResult> Datos(int id, string? deptos = null)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (id <= 0) return BadRequest(new { error = "ID_CALCULO inválido" });

        using var db = Cpq();
        await db.OpenAsync();

        // A null calculation is reported as missing payroll configuration rather than as a
        // not-found ID.
        var calculo = await NominaEngineService.LeerCalculoAsync(db, id);
        if (calculo == null) return BadRequest(new { error = "Falta configuración de nómina. Ejecuta el Diagnóstico y Reparación." });

        string empresa = await NominaEngineService.NombreEmpresaAsync(db);

        // Department filtering happens at load time; supervisor filtering is left to the front
        // end, which gets the jefes list.
        var (colsP, colsD, filas) = await CargarAsync(db, id, ParseDeptos(deptos));

        // Departamentos agrupados.
        var grupos = filas.GroupBy(e => new { e.numDepto, e.departamento })
            .OrderBy(g => g.Key.numDepto)
            .Select(g =>
            {
                // Subtotals are computed before the employee list is sorted; sorting by code only
                // affects the order of output rows.
                var (v, tp, td, neto, n) = Agrega(g);
                return new
                {
                    num = g.Key.numDepto,
                    nombre = g.Key.departamento,
                    empleados = g.OrderBy(e => e.codigo).Select(e => new
                    {
                        codigo = e.codigo, nombre = e.nombre, diasPag = e.diasPag, diasTrab = e.diasTrab,
                        valores = e.valores, totalPerc = e.totalPerc, totalDeduc = e.totalDeduc, neto = e.neto,
                        idLider = e.idLider, jefe = e.jefe,
                    }),
                    subtotal = new { valores = v, totalPerc = tp, totalDeduc = td, neto = neto, n = n },
                };
            })
            .ToList();

        // The grand total covers every loaded row, in other words the department filter applies
        // but no supervisor filter does.
        var tv = Agrega(filas);
        // Jefes para el filtro del front; los empleados sin jefe solo se señalan.
        var areas = filas
            .Where(e => e.idLider > 0)
            .GroupBy(e => new { e.idLider, e.jefe })
            .Select(g => new { id = g.Key.idLider, nombre = g.Key.jefe, n = g.Count() })
            .OrderBy(x => x.nombre).ToList();
        // Tells the front end whether to offer a "no supervisor" option, since those employees are
        // left out of jefes.
        var sinArea = filas.Any(e => e.idLider <= 0);
        return Json(new
        {
            empresa = empresa,
            periodo = new
            {
                tipo = (string)calculo.TIPO_CONCEPTO,
                numero = (int)calculo.NUM_CONCEPTO,
                ejercicio = (int)calculo.EJERCICIO,
                inicio = (string)calculo.EMPIEZA,
                fin = (string)calculo.TERMINA,
                calculado = (int)calculo.CALCULADO,
                afectado = (int)calculo.AFECTADO,
            },
            columnasP = colsP,
            columnasD = colsD,
            departamentos = grupos,
            jefes = areas,
            haySinJefe = sinArea,
            granTotal = new { valores = tv.v, totalPerc = tv.tp, totalDeduc = tv.td, neto = tv.neto, n = tv.n },
        });
    }

    /// <summary>Exporta a .xlsx: filas empleado x cada concepto (pesos) + total percepciones/deducciones/neto, agrupado por departamento.</summary>
    [HttpGet("exportar")]
    public async Task<IActionResult> Exportar(int id, string? deptos = null, string? jefes = null)
    {
        if (!_tenant.Resolved) return BadRequest(new { error = ERR_NO_SELECCION });
        if (id <= 0) return BadRequest(new { error = "ID_CALCULO inválido" });

        using var db = Cpq();
        await db.OpenAsync();

        // The same loader as Datos, so the export shows the same columns and department filter as
        // the screen.
        var (colsP, colsD, filas) = await CargarAsync(db, id, ParseDeptos(deptos));

        // Filtro por área/jefe de empleado (parámetro jefes = ids de empleado del jefe, separados por coma).
        if (!string.IsNullOrWhiteSpace(jefes))
        {
            // Only non-negative integers are kept from the supervisor list; unparseable entries
            // are dropped.
            var jset = jefes.Split(',', StringSplitOptions.RemoveEmptyEntries)
                .Select(s => int.TryParse(s.Trim(), out var n) ? n : -1).Where(n => n >= 0).ToHashSet();
            // If no valid supervisor IDs remain, the filter is ignored and all loaded rows are
            // exported.
            if (jset.Count > 0) filas = filas.Where(e => jset.Contains(e.idLider)).ToList();
        }
        // Checked after both filters so that an empty combination yields a JSON error instead of
        // an empty workbook.
        if (filas.Count == 0) return BadRequest(new { error = "No hay datos para exportar con los filtros seleccionados." });

        // Tabla a exportar: fila plana por empleado + fila de subtotal por departamento + total general.
        var rows = new List<Dictionary<string, object?>>();
        // Departments are ordered by number and employees by code, with each department's subtotal
        // row right after its employees.
        foreach (var g in filas.GroupBy(e => new { e.numDepto, e.departamento }).OrderBy(g => g.Key.numDepto))
        {
            foreach (var e in g.OrderBy(x => x.codigo))
                rows.Add(FilaExcel(e.codigo, e.nombre, e.departamento, e.diasPag, e.diasTrab, e.valores, e.totalPerc, e.totalDeduc, e.neto, colsP, colsD));
            var (v, tp, td, neto, _) = Agrega(g);
            // Subtotal rows leave code, department and days blank and put the label in the
            // employee name column.
            rows.Add(FilaExcel("", $"TOTAL {g.Key.departamento}", "", null, null, v, tp, td, neto, colsP, colsD));
        }
        // The grand total is recomputed over the filtered rows, so it equals the sum of the
        // exported department subtotals.
        var (vt, tpt, tdt, netot, _) = Agrega(filas);
        rows.Add(FilaExcel("", "TOTAL GENERAL", "", null, null, vt, tpt, tdt, netot, colsP, colsD));

        var ms = new MemoryStream();
        ms.SaveAs(rows, sheetName: "Lista de raya", excelType: ExcelType.XLSX);
        // Rewinds the stream after writing so the response sends the workbook from its first byte.
        ms.Position = 0;

        // The file name carries the calculation ID and the server's local date.
        return File(ms, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
            $"lista_raya_{id}_{DateTime.Now:yyyy-MM-dd}.xlsx");
    }

    /// <summary>
    /// Builds one sheet row as an ordered dictionary whose keys become the column headers: fixed
    /// columns, earnings, total earnings, deductions, total deductions, net.
    /// </summary>
    private static Dictionary<string, object?> FilaExcel(string codigo, string nombre, string depto,
        decimal? diasPag, decimal? diasTrab, Dictionary<string, decimal> valores,
        decimal totalPerc, decimal totalDeduc, decimal neto,
        ConceptoCol[] colsP, ConceptoCol[] colsD)
    {
        // Missing day counts become empty strings so the cell is blank instead of zero.
        var d = new Dictionary<string, object?>
        {
            ["Registro"] = codigo, ["Empleado"] = nombre, ["Departamento"] = depto,
            ["Días pag"] = diasPag.HasValue ? diasPag.Value : "",
            ["Días trab"] = diasTrab.HasValue ? diasTrab.Value : "",
        };
        // Columns are keyed by description, not by concept key, and a concept the row lacks is
        // written as an empty cell, so every row has the same columns in the same order.
        foreach (var c in colsP)
            d[c.descripcion] = valores.TryGetValue(c.key, out var v) ? v : "";
        d["Total percepc"] = totalPerc;
        foreach (var c in colsD)
            d[c.descripcion] = valores.TryGetValue(c.key, out var v) ? v : "";
        d["Total deducc"] = totalDeduc;
        d["Neto a pagar"] = neto;
        return d;
    }
}
