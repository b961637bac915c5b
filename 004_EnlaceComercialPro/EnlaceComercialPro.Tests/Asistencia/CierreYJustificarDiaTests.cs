/*
 * Reuses Controlador and Mensaje from the validation tests, so every controller here shares the
 * same unreachable database and anonymous user. Each test either stops at a refusal made before
 * the connection opens or checks the fixed text a database failure is turned into.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using Microsoft.AspNetCore.Mvc;
using static EnlaceComercialPro.Tests.Asistencia.AsistenciaValidacionesTests;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>The CerrarAsistencia (closing a period), ConfigLectura (settings readers) and AgregarJustificante (justifying a day, relay off, expediente detail) pieces of the attendance controller.</summary>
public class CierreYJustificarDiaTests
{
    [Fact]
    public async Task Cerrar_periodo_sin_fecha_se_rechaza_antes_de_abrir_la_base()
    {
        var c = Controlador();
        // A null body and a body with only Centro both get the same date request, so a null body
        // is not dereferenced.
        Assert.Equal("Indica la fecha.", Mensaje(Assert.IsType<BadRequestObjectResult>(await c.Cerrar(null!)).Value));
        Assert.Equal("Indica la fecha.", Mensaje(Assert.IsType<BadRequestObjectResult>(await c.Cerrar(new AsistenciaController.CerrarDto { Centro = 3 })).Value));
    }

    [Fact]
    public async Task Configuracion_de_alertas_y_de_captura_manual_sin_base_responden_500_generico()
    {
        var c = Controlador();
        // Both settings readers wrap the failure in a 500; only the manual-capture text is
        // checked.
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
        // Null body, expediente 0 and the unknown decision "PAGAR" are each refused.
        Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(null!));
        Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(new AsistenciaController.ChecoJustDto { ExpedienteId = 0, Fecha = hoy, Decision = "JUSTIFICAR" }));
        Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(new AsistenciaController.ChecoJustDto { ExpedienteId = 5, Fecha = hoy, Decision = "PAGAR" }));
        // " sin_pago " with spaces and lower case is accepted as a decision, so the refusal
        // reached is the future date.
        var futuro = Assert.IsType<BadRequestObjectResult>(await c.AgregarJustificante(new AsistenciaController.ChecoJustDto { ExpedienteId = 5, Fecha = hoy.AddDays(1), Decision = " sin_pago " }));
        Assert.Equal("No se justifica un día futuro.", Mensaje(futuro.Value));
    }

    [Fact]
    public async Task Apagar_el_relay_de_WhatsApp_solo_lo_hace_el_administrador_de_asistencia()
    {
        // The default context has no user with the attendance-admin role, hence 403.
        var r = Assert.IsType<ObjectResult>(await Controlador().DesactivarWhatsApp());
        Assert.Equal(403, r.StatusCode);
    }

    [Fact]
    public async Task Detalle_de_expediente_sin_base_responde_500()
    {
        // The database failure is reported as a 500 with a generic text.
        var r = Assert.IsType<ObjectResult>(await Controlador().DetalleExpediente(7));
        Assert.Equal(500, r.StatusCode);
        Assert.Equal("No se pudo completar la operación.", Mensaje(r.Value));
    }
}
