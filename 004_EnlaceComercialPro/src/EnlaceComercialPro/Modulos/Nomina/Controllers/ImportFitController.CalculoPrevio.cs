/*
 * Handles a POST that validates a pay period and returns calculated totals with warnings as JSON.
 * It resolves the tenant, opens one connection for all checks, rejects periods that are current or
 * already paid, then runs the calculation with persistirVariables set to false. Per-employee
 * warnings and formula warnings are merged into a single list. Helpers read an upload as UTF-8
 * text and map a closing record to an active calendar id.
 */
using System.Data.Common;
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.DataProtection;
using Dapper;
using Microsoft.Data.SqlClient;

#pragma warning disable CS0618

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private async Task<string> LeerContenidoAsync(IFormFile? f)
    {
        // A null or empty upload yields an empty string instead of throwing, so callers see a
        // missing file as no content.
        if (f is null || f.Length == 0) return "";
        using var s = new StreamReader(f.OpenReadStream(), System.Text.Encoding.UTF8);
        return await s.ReadToEndAsync();
    }

    private async Task<ImportacionFila> LeerCierreAsync(SqlConnection db, int id)
        => await AsistenciaLecturaDatos.CierreAsync<ImportacionFila>(db, id);

    private async Task<(int active, string? errorMsg)> VerificarPeriodoEditableAsync(ImportacionFila cierre, SqlConnection db)
    {
        // A null, zero or negative period number or fiscal year fails here, before the .Value
        // reads below.
        if (!(cierre.PeriodoNumero > 0) || !(cierre.Ejercicio > 0))
            return (0, "El periodo no existe.");

        int active = await Servicios.PeriodoNomina.ResolverActivoAsync(db, cierre.PeriodoNumero.Value, cierre.Ejercicio.Value, cierre.FechaInicio, cierre.IdTipoPeriodo);

        // A result of zero or less means no calendar matched, so the caller gets no id and a
        // message to configure one.
        if (active <= 0)
            return (0, $"No existe calendario para el periodo #{cierre.PeriodoNumero} del ejercicio {cierre.Ejercicio}. Configure el calendario de nómina primero.");

        return (active, null);
    }

    [HttpPost("procesar")]
    public async Task<IActionResult> ProcesarAsync(int idPeriodo)
    {
        await AsegurarTenantAsync();
        if (!T.Resolved)
            return BadRequest(new { error = "Tenant no resuelto" });
        if (idPeriodo <= 0)
            return BadRequest(new { error = "Periodo inválido" });

        await using var db = Cpq();
        await db.OpenAsync();

        // Both status checks run before CalcularAsync, so a current or paid period is rejected
        // without calculating.
        if (await Servicios.PeriodoNomina.EstaVigenteAsync(db, idPeriodo))
            return BadRequest(new { error = "El periodo está vigente: no se pueden aplicar percepciones desde SÁC." });
        if (await Servicios.PeriodoNomina.EstaPagadoAsync(db, idPeriodo))
            return BadRequest(new { error = "El periodo ya fue pagado: no se pueden aplicar percepciones desde SÁC." });

        (int, int, decimal, decimal, List<(string, string, string)>) r;
        try
        {
            r = await CalcularAsync(db, idPeriodo, persistirVariables: false);
        }
        catch (Servicios.PeriodoNomina.PeriodoBloqueadoException ex)
        { return BadRequest(new { error = ex.Message }); }

        // Item5 tuples become "aviso" entries, and formula warnings are appended with an empty key
        // and name, so the client receives one list.
        var msgs = r.Item5.Select(x => (object)new { tipo = "aviso", clave = x.Item1, nombre = x.Item2, motivo = x.Item3 }).ToList();
        msgs.AddRange(_avisosFormulas.Select(a => (object)new { tipo = "formula", clave = "", nombre = "", motivo = a }));
        // Item1 to Item4 map to employees, employees with incidents, salary and net.
        return Json(new { ok = true, calculo = new { empleados = r.Item1, conIncidencias = r.Item2, sueldo = r.Item3, neto = r.Item4 }, noProcesados = msgs });
    }
}
