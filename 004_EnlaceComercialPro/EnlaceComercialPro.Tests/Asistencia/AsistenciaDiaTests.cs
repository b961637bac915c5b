/*
 * Checks that the day-level actions of the attendance controller reject incomplete or invalid
 * input with a BadRequest whose mensaje names the problem. These actions are holidays, closing
 * decisions, reopening, swaps and shift import from a spreadsheet. The database is unreachable, so
 * each rejection comes from validation alone.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaDiaTests
{
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    /// <summary>
    /// Fails the test unless the result is BadRequest, then pulls mensaje out of the anonymous
    /// body.
    /// </summary>
    private static string? Mensaje(IActionResult r)
    {
        var b = Assert.IsType<BadRequestObjectResult>(r);
        return b.Value!.GetType().GetProperty("mensaje")!.GetValue(b.Value) as string;
    }

    [Fact]
    public async Task Festivo_de_ley_no_se_captura_y_el_festivo_pide_fecha_y_nombre()
    {
        var c = Controlador();
        // A date that is already a statutory holiday is refused. For other dates, both date and
        // name are required.
        Assert.Contains("papel", Mensaje(await c.GuardarFestivo(new() { Fecha = new DateTime(2027, 9, 16), Nombre = "Independencia" })));
        Assert.Contains("fecha", Mensaje(await c.GuardarFestivo(new() { Nombre = "Feria" })));
        Assert.Contains("obligatorio", Mensaje(await c.GuardarFestivo(new() { Fecha = new DateTime(2027, 8, 3) })));
    }

    [Fact]
    public async Task Decision_de_cierre_pide_una_decision_conocida_y_motivo_para_devolver()
    {
        var c = Controlador();
        // firmado is not an accepted decision; devuelto is accepted but needs a reason.
        Assert.Contains("decisión", Mensaje(await c.CierreDecision(7, new() { ExpedienteId = 5, Estado = "firmado" })));
        Assert.Contains("motivo", Mensaje(await c.CierreDecision(7, new() { ExpedienteId = 5, Estado = "devuelto" })));
    }

    [Fact]
    public async Task Reabrir_un_cierre_pide_motivo()
    {
        // A reason made only of whitespace counts as missing.
        Assert.IsType<BadRequestObjectResult>(await Controlador().PostReabrir(7, new() { Motivo = "  " }));
    }

    [Fact]
    public async Task Permuta_pide_la_fecha_de_inicio()
    {
        // Both employees are given, but the start date is left unset.
        Assert.Contains("inicio", Mensaje(await Controlador().Permutar(new() { ExpedienteA = 1, ExpedienteB = 2 })));
    }

    [Fact]
    public async Task Turnos_desde_excel_piden_filas_con_turno_y_una_vigencia_desde_hoy()
    {
        var c = Controlador();
        var fila = new AsistenciaController.TurnoXlFila { ExpedienteId = 4, TurnoId = 2 };
        // A row without TurnoId is refused, and a complete row still fails when Desde is
        // yesterday.
        Assert.IsType<BadRequestObjectResult>(await c.AplicarExcelTurnos(new() { Filas = new() { new() { ExpedienteId = 4 } } }));
        Assert.Contains("anterior a hoy", Mensaje(await c.AplicarExcelTurnos(new() { Filas = new() { fila }, Desde = DateTime.Today.AddDays(-1) })));
    }
}
