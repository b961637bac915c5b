using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>Parts .15 (week calculation), .18 (closing a period), .21 (settings readers) and .23 (justifying a day, relay off, expediente detail) of the attendance controller.</summary>
public class AsistenciaPiezasDTests
{
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=2"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    private static string? Mensaje(object? o) => o?.GetType().GetProperty("mensaje")?.GetValue(o) as string;

    [Fact]
    public async Task Cerrar_periodo_sin_fecha_se_rechaza_antes_de_abrir_la_base()
    {
        var c = Controlador();
        Assert.Equal("Indica la fecha.", Mensaje(Assert.IsType<BadRequestObjectResult>(await c.Cerrar(null!)).Value));
        Assert.Equal("Indica la fecha.", Mensaje(Assert.IsType<BadRequestObjectResult>(await c.Cerrar(new AsistenciaController.CerrarDto { Centro = 3 })).Value));
    }

    [Fact]
    public async Task Configuracion_de_alertas_y_de_captura_manual_sin_base_responden_500_generico()
    {
        var c = Controlador();
        var alertas = Assert.IsType<ObjectResult>(await c.AlertasGet());
        var manual = Assert.IsType<ObjectResult>(await c.ConfigManualGet());
        Assert.Equal(500, alertas.StatusCode);
        Assert.Equal(500, manual.StatusCode);
        Assert.Equal("Error interno.", Mensaje(manual.Value));
    }

    [Fact]
    public async Task Justificar_un_dia_pide_expediente_fecha_y_decision_valida_y_no_acepta_dias_futuros()
    {
        var c = Controlador();
        var hoy = DateTime.Today;
        Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(null!));
        Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(new AsistenciaController.ChecoJustDto { ExpedienteId = 0, Fecha = hoy, Decision = "JUSTIFICAR" }));
        Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(new AsistenciaController.ChecoJustDto { ExpedienteId = 5, Fecha = hoy, Decision = "PAGAR" }));
        var futuro = Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(new AsistenciaController.ChecoJustDto { ExpedienteId = 5, Fecha = hoy.AddDays(1), Decision = " sin_pago " }));
        Assert.Equal("No se justifica un día futuro.", Mensaje(futuro.Value));
    }

    [Fact]
    public async Task Apagar_el_relay_de_WhatsApp_solo_lo_hace_el_administrador_de_asistencia()
    {
        var r = Assert.IsType<ObjectResult>(await Controlador().DesactivarWhatsApp());
        Assert.Equal(403, r.StatusCode);
    }

    [Fact]
    public async Task Detalle_de_expediente_sin_base_responde_500()
    {
        var r = Assert.IsType<ObjectResult>(await Controlador().DetalleExpediente(7));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("No se pudo completar la operación.", Mensaje(r.Value));
    }

    [Fact]
    public void La_semana_lee_el_dia_con_el_calculo_de_asistencia_y_nombra_su_estado()
    {
        var turno = new AsistenciaCalculo.Turno { HoraEntrada = new TimeSpan(9, 0, 0), HoraSalida = new TimeSpan(18, 0, 0), ToleranciaMin = 10, Dias = "1111100" };
        var lunes = new DateTime(2026, 12, 14);
        var ahora = lunes.AddDays(7);
        AsistenciaCalculo.Checada Marca(DateTime t, string tipo) => new() { ExpedienteId = 1, FechaHora = t, Tipo = tipo };

        var tarde = RelojAsistencia.InterpretarDia(lunes, turno, new[] { Marca(lunes.AddHours(9).AddMinutes(12), "ENTRADA"), Marca(lunes.AddHours(18), "SALIDA") }, ahora, null, null, 15, 15);
        var sinMarcas = RelojAsistencia.InterpretarDia(lunes, turno, [], ahora, null, null, 15, 15);
        var sabado = RelojAsistencia.InterpretarDia(lunes.AddDays(5), turno, [], ahora, null, null, 15, 15);

        Assert.Equal("retardo", tarde.Estado);
        Assert.Equal(12, tarde.RetardoMin);
        Assert.Equal("falta", sinMarcas.Estado);
        Assert.Equal("descanso", sabado.Estado);
    }
}
