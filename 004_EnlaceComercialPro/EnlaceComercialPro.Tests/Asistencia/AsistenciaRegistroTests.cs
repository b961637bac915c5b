/*
 * Exercises the public self-registration and face-reference endpoints of the attendance module
 * with no database behind them, and a group of pure helpers: photo-quality guidance, base64 photo
 * decoding with a size cap, the shift text shown after a clock-in, and phone masking. Each
 * controller is built with empty configuration and an empty request service provider, and its JSON
 * answer is read back through Json.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaRegistroTests
{
    /// <summary>
    /// Serializes the Ok payload into a JsonElement so anonymous-object answers can be read by
    /// property name; the IsType check fails the test on any other result, so the refusals tested
    /// here come back as 200 with ok set to false.
    /// </summary>
    private static JsonElement Json(IActionResult r) =>
        JsonSerializer.SerializeToElement(Assert.IsType<OkObjectResult>(r).Value);

    [Fact]
    public async Task Foto_por_enlace_con_token_mal_formado_responde_el_aviso_generico_sin_tocar_la_base()
    {
        // Empty configuration and an empty service provider give the action nothing to reach a
        // database with, so a pass shows the token is refused first.
        var c = new AsistenciaRostroRegistroController(new ConfigurationBuilder().Build(), NullLogger<AsistenciaRostroRegistroController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = new ServiceCollection().BuildServiceProvider() } },
        };
        // The token has a company part but a second part that is not hex, which is enough for the
        // generic "no longer valid" notice.
        var r = Json(await c.Info(new AsistenciaRostroRegistroController.TokenDto { Token = "empresa-NOHEX" }));
        Assert.False(r.GetProperty("ok").GetBoolean());
        Assert.StartsWith("Este enlace ya no sirve", r.GetProperty("mensaje").GetString());
    }

    [Fact]
    public void Guia_de_foto_de_referencia_pide_acercarse_bajo_el_tamano_y_avisa_la_luz_saturada()
    {
        // Baseline measurements that pass; each case below changes one field with a with-copy, so
        // only that measurement can trip, and the second argument stays 110 throughout.
        var bien = new RostroServicio.Analisis(1, null, null) { AnchoPx = 200, AnchoRel = 0.3, CentroX = 0.5, CentroY = 0.5, Brillo = 120 };
        Assert.Equal("OK", Json(new OkObjectResult(RostroOpciones.FotoReferenciaCalidadConSaturacion(bien, 110))).GetProperty("codigo").GetString());
        // Narrowing the face from 200 px to 90 px gives LEJOS, and raising brightness to 240 gives
        // SATURADO.
        Assert.Equal("LEJOS", Json(new OkObjectResult(RostroOpciones.FotoReferenciaCalidadConSaturacion(bien with { AnchoPx = 90 }, 110))).GetProperty("codigo").GetString());
        Assert.Equal("SATURADO", Json(new OkObjectResult(RostroOpciones.FotoReferenciaCalidadConSaturacion(bien with { Brillo = 240 }, 110))).GetProperty("codigo").GetString());
    }

    [Fact]
    public void Foto_en_base64_acepta_data_url_y_rechaza_lo_que_pasa_del_tope()
    {
        // The data-URL prefix is dropped before decoding, so "AQID" yields bytes 1, 2, 3;
        // non-base64 text yields null.
        Assert.Equal(new byte[] { 1, 2, 3 }, AsistenciaSeguridad.LeerBase64("data:image/jpeg;base64,AQID", 1));
        Assert.Null(AsistenciaSeguridad.LeerBase64("no es base64", 1));
        // With a cap argument of 1, a payload of 1,048,577 bytes (one past 1024 × 1024) is refused
        // with null.
        Assert.Null(AsistenciaSeguridad.LeerBase64(Convert.ToBase64String(new byte[1024 * 1024 + 1]), 1));
    }

    [Fact]
    public async Task Registro_por_enlace_con_token_mal_formado_responde_enlace_invalido_sin_tocar_la_base()
    {
        // Both null dependencies must stay untouched for the test to pass.
        var c = new AsistenciaRegistroController(null!, null!, new ConfigurationBuilder().Build(), NullLogger<AsistenciaRegistroController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { RequestServices = new ServiceCollection().BuildServiceProvider() } },
        };
        var info = Json(await c.Info(new AsistenciaRegistroController.TokenDto { Token = "empresa-NOHEX" }));
        // An empty token on Registrar gets the same "Enlace inválido" message as the malformed
        // token on Info.
        var registro = Json(await c.Registrar(new AsistenciaRegistroController.RegistroDto { Token = "" }));
        Assert.Equal("Enlace inválido", info.GetProperty("mensaje").GetString());
        Assert.Equal("Enlace inválido", registro.GetProperty("mensaje").GetString());
    }

    [Fact]
    public void Detalle_del_registro_da_el_retardo_contra_el_turno_y_la_jornada_en_la_salida()
    {
        var turno = new AsistenciaCalculo.Turno { Nombre = "Matutino", HoraEntrada = new TimeSpan(8, 0, 0) };
        var hoy = new DateTime(2026, 3, 2);
        // Entry at 08:12 against a shift starting 08:00 reports 12 min late; 07:55 reports on time
        // rather than a negative delay.
        Assert.Equal("Turno Matutino: entrada 08:00, 12 min tarde.", Cajeros.DetalleTexto("primera_caja", hoy.AddHours(8).AddMinutes(12), turno, null));
        Assert.Equal("Turno Matutino: entrada 08:00, a tiempo.", Cajeros.DetalleTexto("primera_caja", hoy.AddHours(7).AddMinutes(55), turno, null));
        // For an exit the last argument is the earlier clock-in: 17:05 minus 08:00 gives 9 h 05
        // min, minutes padded to two digits.
        Assert.Equal("Jornada de 9 h 05 min.", Cajeros.DetalleTexto("salida", hoy.AddHours(17).AddMinutes(5), turno, hoy.AddHours(8)));
        // Spaces, brackets and the country prefix are dropped; the output is six asterisks
        // followed by the last four digits.
        Assert.Equal("******5678", Telefonos.Ocultar("+52 (55) 1234-5678"));
    }
}
