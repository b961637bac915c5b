/*
 * Checks that manual marks, day completion, swap resolution, review and the employee app endpoints
 * refuse bad input or a missing employee session before any database access.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaManualATests
{
    /// <summary>
    /// Port 1 on localhost makes any query fail, so the results here come from checks made earlier.
    /// </summary>
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    /// <summary>
    /// Asserts BadRequest and returns its mensaje text.
    /// </summary>
    private static string? Mensaje(IActionResult r)
    {
        var o = Assert.IsType<BadRequestObjectResult>(r).Value!;
        return o.GetType().GetProperty("mensaje")!.GetValue(o) as string;
    }

    [Fact]
    public async Task Marca_manual_pide_tipo_valido_y_motivo_antes_de_abrir_la_base()
    {
        var c = Controlador();
        var ahora = DateTime.Today.AddHours(8);
        // PAUSA is not an accepted type. The padded lowercase " entrada " passes that check and is
        // refused only because the reason is blank.
        Assert.Contains("tipo no válido", Mensaje(await c.Manual(new AsistenciaController.ManualDto { ExpedienteId = 5, Tipo = "PAUSA", FechaHora = ahora, Motivo = "x" })));
        Assert.Contains("motivo", Mensaje(await c.Manual(new AsistenciaController.ManualDto { ExpedienteId = 5, Tipo = " entrada ", FechaHora = ahora, Motivo = "  " })));
    }

    [Fact]
    public async Task Completar_dia_sin_fecha_ni_empleados_se_rechaza()
    {
        var c = Controlador();
        Assert.IsType<BadRequestObjectResult>(await c.Completar(null));
        // A null body and a list of only non-positive ids are both refused.
        Assert.IsType<BadRequestObjectResult>(await c.Completar(new AsistenciaController.CompletarDto { Expedientes = new[] { 0, -3 }, Fecha = DateTime.Today }));
    }

    [Fact]
    public async Task Rechazar_una_permuta_pide_motivo_y_revisar_pide_id()
    {
        var c = Controlador();
        // Rejecting a swap needs a non-blank note, and Id 0 counts as incomplete.
        Assert.Equal("Indica el motivo del rechazo", Mensaje(await c.PermutaResolver(new AsistenciaController.PermutaAccionDto { Id = 7, Aprobar = false, Nota = " " })));
        Assert.Equal("Datos incompletos", Mensaje(await c.Revisar(new AsistenciaController.RevisarDto { Id = 0 })));
    }

    [Fact]
    public async Task Turnos_y_solicitudes_de_la_app_solo_con_sesion_de_empleado()
    {
        var c = Controlador();
        // The default HttpContext carries no employee, so both endpoints answer 403.
        Assert.Equal(403, Assert.IsType<ObjectResult>(await c.MisTurnos(null)).StatusCode);
        Assert.Equal(403, Assert.IsType<ObjectResult>(await c.MisSolicitudes()).StatusCode);
    }
}
