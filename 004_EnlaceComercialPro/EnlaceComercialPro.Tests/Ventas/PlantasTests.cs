/*
 * Exercises the plant actions of PlantasController against an in-memory IPlantaService fake that
 * records what reaches it and answers a preset row count. Each call builds a fresh controller over
 * the fake. Tests check the result type and, where it matters, the fake's call log, so input the
 * controller rejects must leave that log empty.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Ventas.Controllers;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Ventas;

public class PlantasTests
{
    /// <summary>
    /// Records each name or id it is handed in Llamadas; edits and deletes return Filas as the
    /// affected row count, and Falla makes an edit throw.
    /// </summary>
    private sealed class Plantas : IPlantaService
    {
        public List<string> Llamadas { get; } = new();
        public int Filas { get; set; }
        public bool Falla { get; set; }

        public Task GuardarPlantaAsync(int clienteId, string nombre) { Llamadas.Add(nombre); return Task.CompletedTask; }
        public Task<int> EditarPlantaAsync(int clienteId, string antiguo, string nuevo)
            => Falla ? throw new InvalidOperationException("bd") : Task.FromResult(Registrar(nuevo));
        public Task<int> EliminarPlantaAsync(int clienteId, int idPlanta) => Task.FromResult(Registrar(idPlanta.ToString()));
        public Task<IEnumerable<PlantaCliente>> ObtenerPlantasClienteAsync(int clienteId) => Task.FromResult(Enumerable.Empty<PlantaCliente>());
        private int Registrar(string s) { Llamadas.Add(s); return Filas; }
    }

    /// <summary>
    /// The HttpContext's RequestServices carry only logging.
    /// </summary>
    private static PlantasController Controlador(Plantas p) => new(p)
    {
        ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = new ServiceCollection().AddLogging().BuildServiceProvider() } }
    };

    [Fact]
    public async Task ElNombreNuevoSeGuardaNormalizadoYSinFilasEs404()
    {
        var p = new Plantas { Filas = 0 };
        // The new name arrives as "  planta norte " and reaches the service trimmed and
        // uppercased; with 0 rows affected the controller answers 404.
        var r = await Controlador(p).EditarPlanta(7, "Norte", "  planta norte ");
        Assert.IsType<NotFoundObjectResult>(r);
        Assert.Equal(new[] { "PLANTA NORTE" }, p.Llamadas);

        p.Filas = 1;
        Assert.IsType<OkResult>(await Controlador(p).EditarPlanta(7, "Norte", "sur"));
    }

    [Fact]
    public async Task UnNombreVacioOLargoSeRechazaSinTocarLaBase()
    {
        var p = new Plantas();
        Assert.IsType<BadRequestObjectResult>(await Controlador(p).GuardarPlanta(new PlantaCliente { NombrePlanta = "   " }));
        Assert.IsType<BadRequestObjectResult>(await Controlador(p).EditarPlanta(7, "Norte", new string('x', 101)));
        Assert.IsType<BadRequestObjectResult>(await Controlador(p).EliminarPlanta(7, 0));
        Assert.Empty(p.Llamadas);
    }

    [Fact]
    public async Task UnFalloDelServicioDaUn500Generico()
    {
        var r = await Controlador(new Plantas { Falla = true }).EditarPlanta(7, "Norte", "sur");
        var o = Assert.IsType<ObjectResult>(r);
        Assert.Equal(500, o.StatusCode);
        Assert.Equal(AuditoriaHelper.MensajeErrorInterno, o.Value);
    }
}
