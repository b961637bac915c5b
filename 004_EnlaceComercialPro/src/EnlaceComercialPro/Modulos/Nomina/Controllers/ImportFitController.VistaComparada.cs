/*
 * Builds a read-only JSON preview that compares an uploaded PD movements file and a DH absence
 * file with the payroll database of the resolved company. The endpoint resolves the company
 * context on demand, parses both files and loads employee names and concept descriptions over one
 * open connection. Movements are grouped by employee code and by concept, flagged as matched or
 * unmatched and summed into totals.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    /// <summary>Resuelve el contexto de empresa de nómina bajo demanda, no al construir el controlador.</summary>
    private async Task AsegurarTenantAsync()
    {
        // Returns early once the context is resolved or already built, so the catalog is queried
        // at most once per controller instance.
        if (_tenant.Resolved || _tRef != null) return; // ya resuelto o ya preparado
        var svc = HttpContext.RequestServices;
        var catalogo = svc.GetRequiredService<INominaEmpresaCatalog>();
        // The catalog list is loaded before the catalog is handed to the new context.
        await catalogo.ListAsync(false);
        _tRef = new NominaCompanyContext(
            svc.GetRequiredService<IHttpContextAccessor>(), svc.GetRequiredService<NominaConnection>(),
            catalogo);
    }

    /// <summary>
    /// Vista comparada archivo↔BD (sólo lectura, ningún INSERT/UPDATE) de los archivos PD y DH.
    /// </summary>
    [HttpPost]
    [Route("vista-comparada")]
    public async Task<IActionResult> VistaComparada(IFormFile? pd, IFormFile? dh)
    {
        await AsegurarTenantAsync();
        // Without a resolved company the request stops with a 400 before either file is read.
        if (!T.Resolved) return BadRequest(new { error = "Selecciona una empresa primero." });
        var list = ParsePD(await Leer(pd));
        var incs = ParseDH(await Leer(dh));
        using var cn = Cpq();
        await cn.OpenAsync();
        // Índice nombre→código de los empleados
        var empName = (await PrenominaDatos.EmpleadosCodigoNombreAsync(cn)).GroupBy(r => (r.Nombre ?? "").Trim()).ToDictionary(g => g.Key, g => g.First().Codigo ?? "");
        // Keyed by trimmed type text and number, so a movement of type P number 5 looks up ("P",
        // 5).
        Dictionary<(string t, int n), string> conDesc = (await PrenominaDatos.ConceptosTipoNumeroAsync(cn)).GroupBy(r =>
            ((r.Tipo ?? "").Trim(), r.Numero)).ToDictionary(g => g.Key, g => g.First().Nombre ?? "");
        var incExists = (await PrenominaDatos.TiposIncidenciaAsync(cn)).Select(x => (x ?? "").Trim()).ToHashSet(StringComparer.OrdinalIgnoreCase);
        // One row per distinct concept in the PD file, sorted by type then number, and a concept
        // not in the database gets an empty description.
        var rows = list.Select(m => (m.numero, m.tipo)).Distinct()
            .OrderBy(c => c.tipo).ThenBy(c => c.numero)
            .Select(c => new
            {
                numero = c.numero,
                tipo = c.tipo.ToString(),
                descripcion = conDesc.GetValueOrDefault((c.tipo.ToString(), c.numero)) ?? "",
            }).ToList();
        // Codes come from both files, so an employee with only absence records still appears, with
        // a zero total and no concepts.
        var items = list.Select(m => m.codigo).Concat(incs.Select(i => i.codigo)).Distinct().OrderBy(x => x).ToList();
        var difs = items.Select(codigo =>
        {
            var propios = list.Where(m => m.codigo == codigo).ToList();
            return new
            {
                codigo,
                nombre = empName.FirstOrDefault(kv => kv.Value == codigo).Key ?? "",
                match = empName.ContainsValue(codigo),
                conceptos = propios.GroupBy(m => $"{m.tipo}{m.numero}").ToDictionary(g => g.Key, g => g.Sum(m => m.importe)),
                total = propios.Sum(m => m.importe),
                movimientos = propios.Select(m => new
                {
                    concepto = $"{m.tipo}{m.numero}",
                    importe = m.importe,
                    descripcion = conDesc.GetValueOrDefault((m.tipo.ToString(), m.numero)) ?? "",
                    existe = conDesc.ContainsKey((m.tipo.ToString(), m.numero)),
                }).ToList(),
            };
        }).ToList();
        return Json(new
        {
            conceptos = rows,
            empleados = difs,
            resumen = new
            {
                movimientos = list.Count,
                empleados = difs.Count,
                empleadosNoMatch = difs.Count(e => !e.match),
                incidencias = incs.Count,
                conceptosNoMatch = list.Select(m => (m.tipo.ToString(), m.numero)).Distinct().Count(k => !conDesc.ContainsKey(k)),
                incidenciasNoMatch = incs.Select(i => i.nombre).Distinct().Count(n => !empName.ContainsKey(n ?? "")),
                totalImporte = list.Sum(m => m.importe),
            },
        });
    }
}
