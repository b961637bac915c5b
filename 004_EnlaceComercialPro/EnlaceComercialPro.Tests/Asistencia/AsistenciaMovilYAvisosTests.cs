/*
 * Covers chat-message parsing, the check-in reminder rule, the mobile app's token requirement, the
 * employee self-service checks and face-approval gating. Pure helpers are asserted directly.
 * Controllers run with a default HttpContext and, where needed, a private field set by reflection
 * to act as a signed-in employee.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using static EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaMovilYAvisosTests
{
    [Fact]
    public void WhatsApp_LeeLaIntencion_YElRelayElMotivoDeLaFalta()
    {
        // Free text maps to an intent or a reason code; a plain greeting maps to null.
        Assert.Equal("horario", AsistenciaWhatsAppService.Interpretar("¿Me mandas mi horario?"));
        Assert.Equal("salida", AsistenciaWhatsAppService.Interpretar("ya me voy"));
        Assert.Null(AsistenciaWhatsAppService.Interpretar("hola"));
        Assert.Equal("enfermedad", AsistenciaWhatsAppService.DetectarMotivo("No voy, estoy enfermo"));
        Assert.Null(AsistenciaWhatsAppService.DetectarMotivo("buenos días"));
    }

    [Fact]
    public void Recordatorio_SoloTrasLaVentana_SiLaboraYNoHaChecado()
    {
        var turno = new Turno { Nombre = "Matutino", HoraEntrada = new TimeSpan(8, 0, 0), HoraSalida = new TimeSpan(16, 0, 0), Dias = "1111110" };
        var lunes = new DateTime(2026, 3, 9);

        // The arguments are shift, current time, a minutes window and whether the employee already
        // checked in. 8:30 is past 8:00 plus 15, but 8:06 is not. A prior mark suppresses the
        // reminder, and six days after Monday is Sunday, a rest day in 1111110.
        Assert.True(AsistenciaRecordatorioService.Toca(turno, lunes.AddHours(8.5), 15, false));
        Assert.False(AsistenciaRecordatorioService.Toca(turno, lunes.AddHours(8.1), 15, false));
        Assert.False(AsistenciaRecordatorioService.Toca(turno, lunes.AddHours(8.5), 15, true));
        Assert.False(AsistenciaRecordatorioService.Toca(turno, lunes.AddDays(6).AddHours(8.5), 15, false));
    }

    [Fact]
    public async Task App_SinExpedienteEnElToken_Responde401()
    {
        var c = new SynoBex.Modulos.Asistencia.Controllers.MovilAsistenciaController(NullLogger<SynoBex.Modulos.Asistencia.Controllers.MovilAsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };
        // The token carries no employee file, so Inicio answers 401.
        var r = Assert.IsType<ObjectResult>(await c.Inicio());
        Assert.Equal(401, r.StatusCode);
    }

    [Fact]
    public async Task Entregas_DeLaApp_RechazanFechasYTiposAntesDeLeerLaBase()
    {
        var c = new AsistenciaController(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };
        var sinEmpleado = Assert.IsType<ObjectResult>(await c.SemanaEmpleadoAsync(null));
        Assert.Equal(403, sinEmpleado.StatusCode);

        // Setting _empleadoApp to 7 gets past the 403, so the date checks can be reached.
        typeof(AsistenciaController).GetField("_empleadoApp", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.SetValue(c, 7);
        // A week two weeks ahead, a forgotten exit two hours in the future, and a leave ending
        // before it starts are each refused.
        Assert.IsType<BadRequestObjectResult>(await c.SemanaEmpleadoAsync(DateTime.Today.AddDays(14)));
        Assert.IsType<BadRequestObjectResult>(await c.OlvideChecarEmpleadoAsync("SALIDA", DateTime.Now.AddHours(2), null));
        Assert.IsType<BadRequestObjectResult>(await c.PermisoEmpleadoAsync("VACACIONES", DateTime.Today, DateTime.Today.AddDays(-1), null, null, null));
    }

    [Fact]
    public async Task Rostro_SinMotorConfigurado_NoSeApruebaLaSolicitud()
    {
        // With an unopened connection and no engine, approval is refused with status 422 instead
        // of going ahead.
        var r = await RostroSolicitud.AprobarAsync(new SqlConnection(), null!, "/tmp", 1, 1, "rh");
        Assert.Equal(422, r.Status);
    }
}
