/*
 * Tests that an unknown format name returns 404 and that the work-center cover sheet builds the
 * expected HTML.
 */
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesFormatosTests
{
    [Fact]
    public async Task Un_formato_desconocido_es_404_sin_generar_nada()
    {
        // The service gets null dependencies, so a 404 shows the name was rejected before any
        // generation.
        var c = new ExpedientesFormatosController(new ExpedienteFormatosService(null!, null!), NullLogger<ExpedientesFormatosController>.Instance);

        var r = await c.Formato(7, "Recibo", null);

        Assert.IsType<NotFoundObjectResult>(r);
    }

    [Fact]
    public void La_caratula_del_centro_lista_sus_expedientes_codificados_y_solo_las_columnas_pedidas()
    {
        // The names carry <, > and &, so the asserts check HTML encoding. Puesto is on and ingreso
        // off, and the footer's newline must become <br>.
        var html = ExpedienteFormatosService.Caratula("Planta <Norte>",
            [("ANA & RUIZ", "Operadora", new DateTime(2024, 3, 1), "ACTIVO")], bajas: false, puesto: true, ingreso: false,
            "Recibos de nómina (0):\nsin recibos");

        Assert.Contains("Planta &lt;Norte&gt;", html);
        Assert.Contains("<td>ANA &amp; RUIZ</td><td>Operadora</td>", html);
        Assert.DoesNotContain("Ingreso", html);
        Assert.Contains("Recibos de nómina (0):<br>sin recibos", html);
    }
}
