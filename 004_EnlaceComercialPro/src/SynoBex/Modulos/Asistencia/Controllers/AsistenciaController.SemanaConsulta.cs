/*
 * Serves the weekly attendance view for one payroll period and work centre. Semana takes the
 * week's Monday from the payroll period or the requested date, opens a connection and stops early
 * if the incidence tables are missing. It then builds the rows and looks up any registered close
 * for that Monday and centre. Salary columns are cleared before the response is shaped, and the
 * same full-access check decides whether closing is offered.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using FiltroPeriodoAjuste = EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.PeriodoCierre;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // ------------------------------ Consulta semanal ------------------------------

    [HttpGet("semana")]
    public async Task<IActionResult> SemanaConsulta(DateTime? fecha, int? tipo, int? centro)
    {
        try
        {
            // When a period adjustment is present, it sets the week start; tipos is returned
            // unchanged for the period selector.
            var (ajuste, tipos) = await PeriodoCierreAsync(fecha, tipo);
            // Without a date, a day seven days before today is used, so the default is the
            // previous week.
            var ini = ajuste?.Ini ?? (fecha ?? DateTime.Today.AddDays(-7)).StartOfWeek(DayOfWeek.Monday);
            using var db = Db();
            await db.OpenAsync();
            // Sin tabla: respuesta controlada (no 500).
            if (!await TablasIncidenciasAsync(db)) return SinTabla();

            // A centre that is zero, negative or missing is passed as null to both queries.
            var rango = await CalcularCierreAsync(db, ajuste, ini, centro > 0 ? centro : null);
            var e = await CierreVigenteAsync(db, ini, centro > 0 ? centro : null, ajuste);
            var soloNomina = !RhCompleto();
            // Daily salary is always zeroed; the estimated discount is kept only for users with
            // full payroll access.
            foreach (var f in rango.Filas) { f.SalarioDiario = 0m; if (soloNomina) f.DescuentoEstimado = 0m; }
            // The previous link is Lunes minus seven days and the next is the day after Domingo,
            // both formatted as yyyy-MM-dd.
            return Ok(new
            {
                rango.Lunes, rango.Domingo, rango.Filas,
                rango.Bloqueos, rango.Avisos,
                rango.NominaDb, rango.Periodo, rango.Ejercicio,
                rango.PeriodoFechas,
                tipoPeriodo = rango.TipoPeriodo,
                idTipoPeriodo = rango.IdTipoPeriodo == 0 ? (int?)null : rango.IdTipoPeriodo,
                tipos,
                anterior = DateTime.Parse(rango.Lunes).AddDays(-7).ToString("yyyy-MM-dd"),
                siguiente = DateTime.Parse(rango.Domingo).AddDays(1).ToString("yyyy-MM-dd"),
                bonos = new
                {
                    puntualidad = rango.Cfg.PuntMonto, puntualidadPct = rango.Cfg.PuntPct,
                    asistencia = rango.Cfg.AsisMonto, asistenciaPct = rango.Cfg.AsisPct,
                    despensa = rango.Cfg.DespMonto, despensaPct = rango.Cfg.DespPct,
                    retDescuenta = rango.Cfg.RetDescuenta
                },
                cfg = new
                {
                    salAntActivo = rango.Cfg.SalAntActivo, excComActivo = rango.Cfg.ExcComActivo
                },
                cierre = e,
                puedeCerrar = RhCompleto()
            });
        }
        catch (Exception ex)
        {
            // The full exception goes to the log; the client only gets a generic message.
            _log.LogError(ex, "Error al consultar semana de asistencia");
            return StatusCode(500, new { mensaje = "Error interno." });
        }
    }

    /// <summary>Cierre registrado para la semana y el centro (null si no existe).</summary>
    private static async Task<object> CierreVigenteAsync(IDbConnection db, DateTime lunes, int? centro, FiltroPeriodoAjuste? pn)
        => await db.QueryFirstOrDefaultAsync(
            "SELECT desde, hasta, cerradaEn, notaSnapshot FROM Asistencia.CierreSemanal WHERE desde=@d AND (centro=@c OR (@c IS NULL AND centro IS NULL)) AND cerradoPor IS NOT NULL",
            new { d = lunes, c = centro, hayPeriodo = pn != null, tipo = pn?.IdTipo, especial = pn?.EsSemanal ?? false });
}
