/*
 * Checks that the expediente dashboard and the personnel sync reject bad input before any database
 * work, and that sync matching falls back on accounting data. SinBase throws if a connection
 * string is requested, so a 404 or 400 result proves no connection was attempted.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using SynoBex.Modulos.Personal.Datos;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Tests.Personal;

public class PersonalTableroSincroniaTests
{
    private sealed class SinBase : IPersonalConnectionAccessor
    {
        public string Empresa => "EMP01";
        public string Slug => "emp01";
        public string GetConexionIBC() => throw new InvalidOperationException("no debe abrir la base");
    }

    [Fact]
    public async Task La_ficha_de_un_id_no_positivo_es_404_sin_abrir_la_base()
    {
        var c = new ExpedientesTableroController(new SinBase(), new ConfigurationBuilder().Build(),
            NullLogger<ExpedientesTableroController>.Instance);

        // Id 0 is treated as not found without any lookup.
        Assert.IsType<NotFoundObjectResult>(await c.Ficha(0));
    }

    [Fact]
    public async Task Contalink_rechaza_un_cuerpo_que_no_es_objeto_antes_de_abrir_la_base()
    {
        var c = new SincroniaPersonalController(new SinBase(), NullLogger<SincroniaPersonalController>.Instance);

        // A JSON array in place of an object is refused.
        Assert.IsType<BadRequestObjectResult>(await c.ImportarContalink(JsonDocument.Parse("[]").RootElement));
    }

    [Fact]
    public void Sin_curp_en_rrhh_el_ultimo_pago_sale_por_la_curp_de_contabilidad()
    {
        // The expediente has an NSS but no CURP. The Contalink row with the same NSS supplies the
        // CURP under which the payment date is stored, so a last payment is still found.
        var filas = SincroniaPersonal.Evaluar(
            [new SincExpediente { Id = 1, Nss = "12345678903" }],
            new Dictionary<string, SincImss>(),
            [new SincContalink { Nss = "12345678903", Curp = "PELJ800101HDFRRN09", Activo = true }],
            new Dictionary<string, DateTime> { ["PELJ800101HDFRRN09"] = new DateTime(2026, 3, 15) },
            new DateTime(2026, 3, 15), new DateTime(2026, 3, 20));

        Assert.NotEqual("", Assert.Single(filas).UltimoPago);
    }

    [Fact]
    public async Task La_sincronizacion_no_escribe_un_campo_fuera_de_su_lista()
    {
        // A field name outside the allowed list throws before the null connection and the other
        // null arguments are used.
        await Assert.ThrowsAsync<ArgumentException>(() =>
            SincBritevexDatos.ActualizarCampoAsync(null!, null!, 1, "password; DROP TABLE x", "v", "rrhh"));
    }
}
