/*
 * Builds the controller with the Falso object from Grabadora.Crear as its ICompanyContext and an
 * empty request service provider, unlike the other builders, which pass null there. Two of the 500
 * answers here carry a bare string as their value, not an anonymous object, so they are read with
 * a cast instead of Mensaje.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using ICompanyContext = EnlaceComercialPro.Services.ICompanyContext;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>
/// The ReglasYPermutas piece of the attendance controller: the rule supervisors' save, the payroll
/// periods, the closing period and the closed period's pre-payroll, each taken to its refusal or
/// error path without a database.
/// </summary>
public class EncargadosYPeriodosNominaTests
{
    /// <summary>
    /// The same unreachable connection string as the other builders; only the company-context
    /// argument differs.
    /// </summary>
    private static AsistenciaController Controlador() =>
        new(null!, Grabadora.Crear<ICompanyContext>().Falso,
            new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext
            {
                HttpContext = new DefaultHttpContext { RequestServices = new ServiceCollection().BuildServiceProvider() },
            },
        };

    /// <summary>
    /// Yields null when there is no string "mensaje" property.
    /// </summary>
    private static string? Mensaje(object? valor) => valor?.GetType().GetProperty("mensaje")?.GetValue(valor) as string;

    [Fact]
    public async Task Encargados_solo_se_guardan_en_las_dos_tablas_de_reglas_y_con_regla()
    {
        var c = Controlador();
        // A table other than the two rule tables gets "Petición inválida".
        var otra = await c.GuardarEncargados(new AsistenciaController.EncargadosDto { Tabla = "Usuarios", Id = 4, Ids = new() { 1 } });
        Assert.Equal("Petición inválida", Mensaje(Assert.IsType<BadRequestObjectResult>(otra).Value));
        // The right table with Id 0 is still refused.
        var sinRegla = await c.GuardarEncargados(new AsistenciaController.EncargadosDto { Tabla = "NominaConfigReglas", Id = 0 });
        Assert.IsType<BadRequestObjectResult>(sinRegla);
    }

    [Fact]
    public async Task Periodos_de_nomina_sin_empresa_de_nomina_es_una_lista_vacia()
    {
        // Comes back as a 200 holding an empty sequence, not an error, although the database is
        // unreachable.
        var lista = Assert.IsAssignableFrom<IEnumerable<object>>(Assert.IsType<OkObjectResult>(await Controlador().PeriodosNomina(null, null)).Value);
        Assert.Empty(lista);
    }

    [Fact]
    public async Task Periodo_de_cierre_sin_base_responde_500_sin_detalles()
    {
        // The 500 value is a plain string starting with the generic notice.
        var r = Assert.IsType<ObjectResult>(await Controlador().Periodo(new DateTime(2026, 12, 7), null, null));
        Assert.Equal(500, r.StatusCode);
        Assert.StartsWith("El cierre en ventana completa no se pudo generar", r.Value as string);
    }

    [Fact]
    public async Task Prenomina_de_un_cierre_sin_base_responde_500_sin_detalles()
    {
        // The verificar: true path has its own generic prefix.
        var r = Assert.IsType<ObjectResult>(await Controlador().PrenominaFirma(5, verificar: true));
        Assert.Equal(500, r.StatusCode);
        Assert.StartsWith("No se pudo verificar el recibo", r.Value as string);
    }
}
