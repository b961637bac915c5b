/*
 * Covers PIN issuing limits, face-capture consent, parsing of check-in links, JPEG acceptance,
 * shift-history lookup and face-vector comparison. Controller cases rely on validation failing
 * before data access; the rest call static helpers directly.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaPinRostroEnlaceTests
{
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    [Fact]
    public async Task Emision_de_pines_pide_cuerpo_y_a_lo_mas_mil_expedientes()
    {
        var c = Controlador();
        Assert.IsType<BadRequestObjectResult>(await c.ActivoPin(null));
        // 1001 ids is one over the limit of 1000.
        var muchos = new AsistenciaController.PinDto { Expedientes = Enumerable.Range(1, 1001).ToList() };
        Assert.IsType<BadRequestObjectResult>(await c.ActivoPin(muchos));
    }

    [Fact]
    public async Task Captura_de_rostro_exige_consentimiento_con_fecha_valida()
    {
        var c = Controlador();
        var sinConsentimiento = await c.PutRostro(7, new AsistenciaController.RostroDto { Foto = "data:image/jpeg;base64,AA==" }, null!);
        // A photo without consent is refused, and so is consent dated tomorrow.
        var futura = await c.PutRostro(7, new AsistenciaController.RostroDto { Consentimiento = true, ConsentimientoFecha = DateTime.Today.AddDays(1) }, null!);
        Assert.IsType<BadRequestObjectResult>(sinConsentimiento);
        Assert.IsType<BadRequestObjectResult>(futura);
    }

    [Fact]
    public void Enlace_de_checada_se_parte_por_el_ultimo_guion_y_guarda_solo_el_hash()
    {
        var cod = new string('a', 64);
        // The split uses the last hyphen, so a hyphenated company keeps its hyphen. An empty
        // company part or uppercase hex yields null.
        Assert.Equal(("mi-empresa", cod), AsistenciaEnlace.Partir("mi-empresa-" + cod));
        Assert.Null(AsistenciaEnlace.Partir("-" + cod));
        Assert.Null(AsistenciaEnlace.Partir("empresa-" + cod.ToUpperInvariant()));
        // Only the SHA-256 of the code is kept, as 64 lowercase hex digits, and never the code
        // itself.
        Assert.Matches("^[0-9a-f]{64}$", AsistenciaCalculo.Sha256Hex(cod));
        Assert.NotEqual(cod, AsistenciaCalculo.Sha256Hex(cod));
    }

    [Fact]
    public async Task Verificacion_de_rostro_acepta_solo_jpeg_y_sin_motor_deja_pasar_la_checada()
    {
        Assert.Null(RostroVerificacion.Jpeg("data:image/png;base64,iVBORw0KGgo="));
        // These bytes begin with the JPEG start-of-image marker FF D8, while a PNG data URL is
        // refused. With no engine, VerificarAsync returns null and the mark is not blocked.
        Assert.NotNull(RostroVerificacion.Jpeg("data:image/jpeg;base64," + Convert.ToBase64String(new byte[] { 0xFF, 0xD8, 0xFF, 0xE0 })));
        Assert.Null(await RostroVerificacion.VerificarAsync(null!, null, 7, new byte[] { 1 }, null, null));
    }

    [Fact]
    public void Historial_de_turnos_sin_periodos_del_empleado_deja_el_turno_actual()
    {
        var hist = new Dictionary<int, List<TurnoPeriodo>> { [1] = new() { new TurnoPeriodo(new DateTime(2026, 1, 1), null, 9) } };
        // Employee 2 has no periods in the history, so the lookup returns the fallback shift 3 and
        // no note.
        Assert.Equal(3, AsistenciaTurnoHist.TurnoEn(hist, 2, new DateTime(2026, 6, 1), 3));
        Assert.Null(AsistenciaTurnoHist.NotaEn(hist, 2, new DateTime(2026, 6, 1)));
    }

    [Fact]
    public void Distancia_de_rostros_es_la_similitud_en_escala_de_cien()
    {
        var a = new float[] { 1, 0, 0 };
        // Identical vectors score 100 and orthogonal ones 0, checked to three decimals.
        Assert.Equal(100.0, RostroServicio.Distancia(a, a), 3);
        Assert.Equal(0.0, RostroServicio.Distancia(a, new float[] { 0, 1, 0 }), 3);
    }
}
