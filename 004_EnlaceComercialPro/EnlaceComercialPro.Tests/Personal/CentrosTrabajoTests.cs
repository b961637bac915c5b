/*
 * Tests that CentrosTrabajoController validates input before using either of its null services: an
 * unknown time zone and a future assignment date must each end in 400 with a message naming the
 * problem.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Personal.Controllers;

namespace EnlaceComercialPro.Tests.Personal;

public class CentrosTrabajoTests
{
    private static CentrosTrabajoController Controlador() => new(null!, null!, NullLogger<CentrosTrabajoController>.Instance);

    [Fact]
    public async Task Guardar_rechaza_una_zona_horaria_desconocida_antes_de_la_base()
    {
        var r = await Controlador().Guardar(new CentrosTrabajoController.CentroDto { Nombre = "Planta Norte", ZonaHoraria = "Marte/Olympus" });

        var bad = Assert.IsType<BadRequestObjectResult>(r);
        Assert.Contains("zona horaria", bad.Value!.ToString());
    }

    [Fact]
    public async Task Asignar_no_acepta_fechas_futuras()
    {
        // The date is tomorrow relative to the machine's clock, so the test doesn't depend on a
        // fixed day.
        var r = await Controlador().Asignar(new CentrosTrabajoController.AsignarDto { Expedientes = new() { 7 }, CentroId = 2, Fecha = DateTime.Today.AddDays(1) });

        Assert.Contains("futura", Assert.IsType<BadRequestObjectResult>(r).Value!.ToString());
    }
}
