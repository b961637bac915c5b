/*
 * Covers the kiosk device check, the automatic choice of the next mark type, and the precedence of
 * an employee's location rule over the company's. The type helpers take the last type, its time,
 * the current time and the shift.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using SynoBex.Modulos.Asistencia.Controllers;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaKioscoYUbicacionTests
{
    [Fact]
    public async Task Kiosco_SinTokenDeDispositivo_PideVincular()
    {
        var c = new AsistenciaKioscoController(null!, null!, new ConfigurationBuilder().Build(), NullLogger<AsistenciaKioscoController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };
        // Without a device token the kiosk answers 410 and asks to be linked.
        var r = Assert.IsType<ObjectResult>(await c.Estado(null));
        Assert.Equal(410, r.StatusCode);
    }

    [Fact]
    public void Kiosco_TipoAutomatico_SigueAlUltimo_YReiniciaTrasElDescanso()
    {
        var turno = new Turno { HoraEntrada = new TimeSpan(8, 0, 0), HoraSalida = new TimeSpan(16, 0, 0), Dias = "1111111" };
        var lunes = new DateTime(2026, 3, 9);

        Assert.Equal("ENTRADA", CalcularTipo(null, null, lunes.AddHours(8), turno));
        Assert.Equal("SALIDA", CalcularTipo("ENTRADA", lunes.AddHours(8), lunes.AddHours(12), turno));
        // After an exit at 16:00, a mark at 7:54 the next day restarts with ENTRADA, before the
        // 8:00 entry.
        Assert.Equal("ENTRADA", CalcularTipo("SALIDA", lunes.AddHours(16), lunes.AddDays(1).AddHours(7.9), turno));
    }

    [Fact]
    public void TipoAutomatico_TrasSalirEnLaTarde_ReiniciaEsaNoche()
    {
        var turno = new Turno { HoraEntrada = new TimeSpan(8, 0, 0), HoraSalida = new TimeSpan(16, 0, 0), Dias = "1111111" };
        var lunes = new DateTime(2026, 3, 9);

        // The same rule with short codes: after an exit at 18:00, a mark at 3:00 that night gets
        // E.
        Assert.Equal("E", TipoAutomatico.Siguiente("S", lunes.AddHours(18), lunes.AddDays(1).AddHours(3), turno));
    }

    [Fact]
    public void Ubicacion_LaOrdenDelEmpleadoMandaSobreLaEmpresa()
    {
        var empresa = new UbicacionChecada.ReglasEmpresa(false, false, 150, 100);

        // The employee value is matched regardless of case. A null value falls back to the company
        // rules, which here do not require GPS.
        Assert.True(Despacho.ReglaUbicacionEfectiva("bloquear", empresa, 0).Bloquear);
        Assert.True(Despacho.ReglaUbicacionEfectiva("NO_VALIDAR", empresa, 0).SinValidar);
        Assert.False(Despacho.ReglaUbicacionEfectiva(null, empresa, 0).GpsObligatorio);
    }
}
