/*
 * Tests employee change requests. It covers the rules that normalize requested phone and bank
 * values and compare them with current data, the guard on rejections, and token handling for the
 * self-service data link. Most checks call static rules directly. The two that touch services pass
 * an unopened connection or an empty configuration, so they pass only if the input is refused
 * first.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Personal;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using SolicitudCambioReglas = EnlaceComercialPro.Modulos.Personal.Servicios.SolicitudCambioReglas;

namespace EnlaceComercialPro.Tests.Personal;

public class SolicitudesCambioTests
{
    [Fact]
    public void Solicitud_de_telefono_se_normaliza_y_sin_cambio_no_procede()
    {
        // The country code and the extra 1 are dropped, leaving the 10-digit local number.
        var (nuevos, motivo) = SolicitudCambioReglas.ValoresNuevos(SolicitudCambioReglas.CapTelefono,
            new Dictionary<string, string?> { ["valor"] = "+52 1 55 1234 5678" });
        Assert.Null(motivo);
        Assert.Equal("5512345678", nuevos!["telefono"]);

        // A current phone written with spaces normalizes to the same digits, so the request counts
        // as no change.
        var actuales = SolicitudCambioReglas.ActualesNormalizados("55 1234 5678", null, null, null);
        Assert.True(SolicitudCambioReglas.SinCambios(SolicitudCambioReglas.CapTelefono, nuevos, actuales[SolicitudCambioReglas.CapTelefono]));
        // For display, the stored digits are grouped 3-3-4.
        Assert.Equal("551 234 5678", SolicitudCambioReglas.ValorDeJson(SolicitudCambioReglas.CapTelefono, nuevos, false));

        // Too few digits returns null values with a reason, instead of throwing.
        var (malo, porque) = SolicitudCambioReglas.ValoresNuevos(SolicitudCambioReglas.CapTelefono,
            new Dictionary<string, string?> { ["valor"] = "123" });
        Assert.Null(malo);
        Assert.Equal("Indica un teléfono válido de 10 dígitos.", porque);
    }

    [Fact]
    public void Cuenta_guarda_la_clabe_que_la_aprobacion_confirma()
    {
        const string clabe17 = "00218000000000000";
        int[] pesos = [3, 7, 1];
        // Builds a valid check digit: each of the 17 digits is multiplied by the repeating weights
        // 3, 7, 1 and reduced mod 10. Here the products are 0, 0, 2, 3, 6 and then zeros, a sum of
        // 11, so the digit is (10 - 1) % 10 = 9.
        var suma = clabe17.Select((c, i) => (c - '0') * pesos[i % 3] % 10).Sum();
        var clabe = clabe17 + (10 - suma % 10) % 10;

        var (nuevos, motivo) = SolicitudCambioReglas.ValoresNuevos(SolicitudCambioReglas.CapCuenta,
            new Dictionary<string, string?> { ["clabe"] = clabe[..9] + " " + clabe[9..] });
        Assert.Null(motivo);
        Assert.Equal(NominaVinculo.SoloDigitos(clabe), nuevos!["cuenta"]);
        Assert.True(SolicitudCambioReglas.Campo(SolicitudCambioReglas.CapCuenta)!.PideComprobante);
        // The displayed value starts with the last four digits, followed by the bank label for the
        // 002 prefix.
        Assert.StartsWith(clabe[^4..] + " · CLABE de Banamex", SolicitudCambioReglas.ValorDeJson(SolicitudCambioReglas.CapCuenta, nuevos, false));
    }

    [Fact]
    public async Task Rechazo_sin_motivo_se_niega_antes_de_la_base()
    {
        // The connection has no connection string and is never opened; the short motive is refused
        // with status 400 before that.
        var r = await SolicitudesCambioService.RechazarAsync(new SqlConnection(), 1, 1, " no ", "rh");
        Assert.Equal(400, r.Status);
    }

    [Fact]
    public async Task Mis_datos_con_enlace_no_valido_responde_ok_false()
    {
        // The token is 40 characters, a dash and an underscore, then 6 more. Dashes inside both
        // the token and the company slug survive the split, and surrounding spaces are trimmed.
        var token = new string('a', 40) + "-_" + new string('b', 6);
        Assert.Equal(("mi-empresa", token), PersonalJornadaService.PartirToken(" mi-empresa-" + token + " "));
        Assert.Null(PersonalJornadaService.PartirToken("empresa-corto"));

        var c = new MisDatosController(new ConfigurationBuilder().Build(), NullLogger<MisDatosController>.Instance);
        // An invalid link still answers 200, with ok false in the body rather than an error
        // status.
        var ok = Assert.IsType<OkObjectResult>(await c.Info(new MisDatosController.TokenDto { Token = "empresa-corto" }));
        var json = JsonSerializer.SerializeToElement(ok.Value);
        Assert.False(json.GetProperty("ok").GetBoolean());
    }
}
