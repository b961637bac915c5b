/*
 * Tests the gates in HelpDeskMailService: template switches, the internal-notices setting, and the
 * handling of database failures. Crear wraps the template, outbox and CRM-config interfaces in
 * Grabadora recorders and gives the service SinBaseCrm, so any path that reaches the database
 * throws there. Each test then inspects which recorders were called to prove a mail was stopped
 * before anything was queued.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Soporte;

public class HelpDeskMailTests
{
    private static (HelpDeskMailService Mail, Grabadora Plantillas, Grabadora Outbox, Grabadora Config) Crear()
    {
        var (plantillas, gPlantillas) = Grabadora.Crear<IPlantillaCorreoService>();
        var (outbox, gOutbox) = Grabadora.Crear<IOutboxService>();
        var (config, gConfig) = Grabadora.Crear<ICrmConfigService>();
        var mail = new HelpDeskMailService(SinBaseCrm.Crear(), NullLogger<HelpDeskMailService>.Instance,
            plantillas, outbox, crmCfg: config);
        return (mail, gPlantillas, gOutbox, gConfig);
    }

    [Fact]
    public async Task El_aviso_de_asignado_al_cliente_respeta_el_interruptor_de_su_plantilla()
    {
        var (mail, plantillas, outbox, _) = Crear();
        // With the template switch off, the only recorded template call should be the
        // DebeEnviarAsync check for the assigned event, and the outbox stays untouched.
        plantillas.Respuestas["DebeEnviarAsync"] = false;

        await mail.EnviarAvisoAsignadoAsync(7);

        var consulta = Assert.Single(plantillas.Llamadas);
        Assert.Equal(HelpDeskNotificador.EvAsignado, consulta.Args[0]);
        Assert.Empty(outbox.Llamadas);
    }

    [Fact]
    public async Task Un_fallo_de_la_base_no_sale_del_envio_y_no_encola_nada()
    {
        var (mail, plantillas, outbox, _) = Crear();
        // Here the switch is on, so each send goes on to SinBaseCrm and hits its exception. The
        // awaits still complete, which shows the service catches the failure, and the empty outbox
        // shows nothing was queued.
        plantillas.Respuestas["DebeEnviarAsync"] = true;

        await mail.EnviarAvisoAsignadoAsync(7);
        await mail.EnviarAvisoEnProcesoAsync(7);
        await mail.EnviarResumenCierreAsync(7);

        Assert.Empty(outbox.Llamadas);
    }

    [Fact]
    public async Task Con_los_avisos_internos_apagados_no_se_avisa_al_agente_ni_a_soporte()
    {
        var (mail, plantillas, outbox, config) = Crear();
        // Every GetBoolAsync call answers false, so the helpdesk.avisos.internos setting reads as
        // off.
        config.Respuestas["GetBoolAsync"] = false;

        await mail.EnviarAvisoNuevoTicketInternoAsync(7);
        await mail.EnviarAvisoAsignadoAgenteAsync(7);

        // Each of the two sends reads that setting exactly once and stops before touching
        // templates or the outbox.
        Assert.Equal(2, config.Llamadas.Count(l => l.Metodo == "GetBoolAsync" && (string?)l.Args[0] == "helpdesk.avisos.internos"));
        Assert.Empty(plantillas.Llamadas);
        Assert.Empty(outbox.Llamadas);
    }
    [Fact]
    public async Task El_acuse_de_creacion_respeta_el_interruptor_de_la_plantilla_de_alta()
    {
        var (mail, plantillas, outbox, _) = Crear();
        plantillas.Respuestas["DebeEnviarAsync"] = false;

        await mail.NotificarCreacionAsync(7);

        var consulta = Assert.Single(plantillas.Llamadas);
        Assert.Equal(HelpDeskNotificador.EvAlta, consulta.Args[0]);
        Assert.Empty(outbox.Llamadas);
    }

    [Fact]
    public async Task El_aviso_a_agentes_no_sale_con_los_avisos_internos_apagados_ni_sin_destinatarios()
    {
        var (plantillas, _) = Grabadora.Crear<IPlantillaCorreoService>();
        var (outbox, _) = Grabadora.Crear<IOutboxService>();
        var (config, gConfig) = Grabadora.Crear<ICrmConfigService>();
        var (notif, gNotif) = Grabadora.Crear<INotificacionesService>();
        var mail = new HelpDeskMailService(SinBaseCrm.Crear(), NullLogger<HelpDeskMailService>.Instance,
            plantillas, outbox, crmCfg: config, notif: notif);

        // The first run stops at the setting. The second run passes the setting, but with
        // SinBaseCrm behind it no recipients can load, so neither run reaches
        // INotificacionesService. Two config calls in total means each run read the setting only
        // once.
        gConfig.Respuestas["GetBoolAsync"] = false;
        await mail.NotificarAgentesTicketAsync(7);
        gConfig.Respuestas["GetBoolAsync"] = true;
        await mail.NotificarAgentesTicketAsync(7);

        Assert.Equal(2, gConfig.Llamadas.Count);
        Assert.Empty(gNotif.Llamadas);
    }
}
