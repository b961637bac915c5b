/*
 * Tests validation in ExpedientesPersonalController. Guardar must gather every error of an invalid
 * record into one 400 before asking for a connection. Normalizar must clean names and status and
 * report missing fields.
 */
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Personal;

public class ExpedientesPersonalTests
{
    private sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("no debe abrir la base");
    }

    /// <summary>
    /// An empty configuration and a bare HttpContext are enough for the validation paths under
    /// test.
    /// </summary>
    private static ExpedientesPersonalController Controlador() =>
        new(new SinBase(), new ConfigurationBuilder().Build(), NullLogger<ExpedientesPersonalController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() } };

    [Fact]
    public async Task Guardar_rechaza_un_expediente_invalido_con_todos_sus_errores_antes_de_abrir_la_base()
    {
        var r = await Controlador().Guardar(new ExpedienteDto { Curp = "abc", Nss = "12" });

        var bad = Assert.IsType<BadRequestObjectResult>(r);
        // The 400 carries an anonymous object, so Message is read by reflection.
        var msg = (string)bad.Value!.GetType().GetProperty("Message")!.GetValue(bad.Value)!;
        Assert.Contains("Indica el nombre del trabajador.", msg);
        Assert.Contains("CURP", msg);
        Assert.Contains("NSS", msg);
    }

    [Fact]
    public void Normalizar_arma_el_nombre_completo_y_una_baja_exige_su_fecha()
    {
        // Padding and lowercase are deliberate: Normalizar must trim, uppercase and join the name
        // and surname, and uppercase the status.
        var d = new ExpedienteDto { Nombre = " ana ", ApellidoPaterno = "ruiz", Estatus = "baja" };

        var errores = ExpedientesPersonalController.Normalizar(d);

        Assert.Equal("ANA RUIZ", d.NombreCompleto);
        Assert.Equal("BAJA", d.Estatus);
        // With status BAJA, the missing baja date must be the only error.
        Assert.Equal(new[] { "Indica la fecha de baja del trabajador." }, errores);
    }
}
