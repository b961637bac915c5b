/*
 * Builds controllers through Controlador, which gives the PersonalFijo an unreachable SQL Server
 * and passes null for the other services. It reads refusal text through Mensaje by reflecting on
 * the anonymous "mensaje" property. Both helpers are internal so the closing and justification
 * tests reuse them through a static using.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>
/// The absence record and relay activation (the ActaYRelay piece), the camera, location and
/// authorised-zone settings (ConfigRostroGeo), the time endpoint (SynoBex Hora), the range export and
/// the overtime decision (SynoBex ExportarYHorasExtra) and the batch review of clock-ins (SynoBex
/// RevisarLote). Each is taken to a refusal or error path before the database.
/// </summary>
public class AsistenciaValidacionesTests
{
    /// <summary>
    /// A fresh controller on each call, so no state carries between cases; the 2-second connect
    /// timeout keeps the database-failure paths short.
    /// </summary>
    internal static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    /// <summary>
    /// Yields null when the value is null, lacks a "mensaje" property or holds a non-string, which
    /// makes a following Assert.Contains fail instead of throwing.
    /// </summary>
    internal static string? Mensaje(object? valor) => valor?.GetType().GetProperty("mensaje")?.GetValue(valor) as string;

    /// <summary>
    /// Fails the test unless the action answered 400.
    /// </summary>
    private static string? Rechazo(IActionResult r) => Mensaje(Assert.IsType<BadRequestObjectResult>(r).Value);

    [Fact]
    public async Task Acta_sin_rango_de_fechas_lo_pide_antes_de_ir_a_la_base()
    {
        // A start date with no end date is refused, and the message names both bounds.
        Assert.Contains("desde y hasta", Rechazo(await Controlador().Acta(7, new DateTime(2026, 12, 1), null)));
    }

    [Fact]
    public async Task Activar_el_relay_es_solo_de_administradores()
    {
        // A DefaultHttpContext carries no authenticated user, so the admin-only action answers a
        // 403 ObjectResult.
        var r = Assert.IsType<ObjectResult>(await Controlador().RelayActivar(new AsistenciaController.RelayActivarDto { LicenseKey = "X" }));
        Assert.Equal(403, r.StatusCode);
    }

    [Fact]
    public async Task Hora_sin_base_responde_un_500_sin_detalles()
    {
        // The database failure becomes a 500 with a fixed text and no exception detail.
        var r = Assert.IsType<ObjectResult>(await Controlador().Hora());
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("Problema temporal.", Mensaje(r.Value));
    }

    [Fact]
    public async Task Camara_rechaza_un_umbral_fuera_de_rango_y_encenderla_sin_permiso()
    {
        var c = Controlador();
        // An out-of-range threshold is refused even with the camera off; with a valid 0.6 and
        // Activo true the refusal moves on to the missing permission.
        Assert.Contains("tolerancia", Rechazo(await c.GuardarConfigRostro(new() { Activo = false, Umbral = 0.2 })));
        Assert.Contains("permiso", Rechazo(await c.GuardarConfigRostro(new() { Activo = true, Umbral = 0.6 })));
    }

    [Fact]
    public async Task Localizacion_rechaza_recordatorios_de_menos_de_cinco_minutos()
    {
        // RecMin 4 falls under the five-minute floor, and the answer is the generic "Datos
        // incorrectos." without naming the field.
        var d = new AsistenciaController.CfgWaDto { Minutos = 3, Radio = 100, PrecisionMax = 50, RecMin = 4 };
        Assert.Equal("Datos incorrectos.", Rechazo(await Controlador().GuardarConfigGeo(d)));
    }

    [Fact]
    public async Task Zona_autorizada_pide_una_fecha_AAAA_MM_DD()
    {
        // A day-first date is refused, and the message asks for year-month-day.
        var r = await Controlador().ZonaAutorizada(new AsistenciaController.ZonaDto { Zona = "31/12/2026" });
        Assert.Contains("AAAA-MM-DD", Rechazo(r));
    }

    [Fact]
    public async Task Exportar_admite_hasta_31_dias_naturales()
    {
        // The ends are 31 days apart, which is 32 calendar days counting both, and the range is
        // refused.
        Assert.Contains("31 dias", Rechazo(await Controlador().Exportar(new DateTime(2026, 1, 1), new DateTime(2026, 2, 1), null, "json")));
    }

    [Fact]
    public async Task Horas_extra_sin_fecha_se_rechazan_y_sin_base_responden_502()
    {
        var c = Controlador();
        // Without Fecha the request is a 400.
        Assert.IsType<BadRequestObjectResult>(await c.RegistrarHorasExtra(new AsistenciaController.HoraExtraDto { ExpedienteId = 3 }));
        // With a date, authorisation and 60 minutes the request passes validation, and the
        // unreachable database is reported as 502 rather than 500.
        var r = Assert.IsType<ObjectResult>(await c.RegistrarHorasExtra(
            new AsistenciaController.HoraExtraDto { ExpedienteId = 3, Fecha = new DateTime(2026, 12, 1), Autorizar = true, Minutos = 60 }));
        Assert.Equal(502, r.StatusCode);
    }

    [Fact]
    public async Task Revision_en_lote_descarta_ids_no_positivos_y_sin_base_responde_500()
    {
        var c = Controlador();
        // Ids 0 and -4 are dropped as non-positive, leaving nothing, hence "No se recibieron".
        Assert.Contains("No se recibieron", Rechazo(await c.RevisarLote(new AsistenciaController.RevisarLoteDto { Ids = new long[] { 0, -4 } })));
        // Two positive ids, even repeated, get past the filter to the database step, which fails
        // with 500.
        var r = Assert.IsType<ObjectResult>(await c.RevisarLote(new AsistenciaController.RevisarLoteDto { Ids = new long[] { 9, 9 }, Aceptar = true }));
        Assert.Equal(500, r.StatusCode);
    }
}
