/*
 * Tests HelpDeskController actions: split, merge, AI suggestion, detail, CSAT invitation, close
 * requests and skill-based auto-assignment. Controlador builds the controller with Grabadora
 * recorders for the repository and the extras service, SinBaseCrm for the database, and null for
 * the rest, under a user named luis with the given roles. Recorder calls that have no configured
 * answer return defaults, such as null for an owner lookup. Each test therefore sets only the
 * answers its path reads, then checks the recorded calls to see what was or wasn't written.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using Microsoft.AspNetCore.Http;
using EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Soporte;

public class HelpDeskTests
{
    private static (HelpDeskController C, Grabadora Repo, Grabadora Extras) Controlador(params string[] roles)
    {
        var (repo, rRepo) = Grabadora.Crear<IHelpDeskRepository>();
        var (extras, rExtras) = Grabadora.Crear<IHelpDeskExtrasService>();
        // The arguments follow the constructor's order; only the repository, the CSAT service and
        // the extras slot are recorders.
        var c = new HelpDeskController(SinBaseCrm.Crear(), repo, null!, Grabadora.Crear<EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat.ICsatService>().Falso, null!, null!, null!, null!, extras, null!, null!, null!, null!);
        var id = new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "luis") }.Concat(roles.Select(r => new Claim(ClaimTypes.Role, r))), "prueba");
        c.ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext { User = new ClaimsPrincipal(id) } };
        return (c, rRepo, rExtras);
    }

    /// <summary>
    /// Reads a property by name from the payload of a JsonResult or ObjectResult; any other result,
    /// or a missing property, yields null.
    /// </summary>
    private static object? Valor(IActionResult r, string campo)
    {
        var v = r switch { JsonResult j => j.Value, ObjectResult o => o.Value, _ => null };
        return v?.GetType().GetProperty(campo)?.GetValue(v);
    }

    [Fact]
    public async Task Dividir_un_ticket_crea_el_nuevo_con_el_usuario_que_lo_pide()
    {
        var (c, _, extras) = Controlador();
        // SplitAsync answers 42, and the action must return that value as idTicketNuevo.
        extras.Respuestas["SplitAsync"] = 42;

        var r = await c.Split(7, new SplitTicketReq { TituloNuevo = "Impresora" });

        Assert.Equal(42, Valor(r, "idTicketNuevo"));
        var (metodo, args) = Assert.Single(extras.Llamadas);
        // Argument 0 is the source ticket and argument 2 is the requesting user's name, taken from
        // the claims.
        Assert.Equal(("SplitAsync", 7, "luis"), (metodo, args[0], args[2]));
    }

    [Fact]
    public async Task Fusionar_consigo_mismo_o_sin_destino_se_rechaza_sin_tocar_el_ticket()
    {
        var (c, _, extras) = Controlador();
        // Merging ticket 7 into itself, or into id 0, is a bad request and never reaches the
        // extras service.
        Assert.IsType<BadRequestObjectResult>(await c.MergeTicket(7, new MergeTicketReq { IdTicketDestino = 7 }));
        Assert.IsType<BadRequestObjectResult>(await c.MergeTicket(7, new MergeTicketReq { IdTicketDestino = 0 }));
        Assert.Empty(extras.Llamadas);
    }

    [Fact]
    public async Task Sugerir_respuesta_con_ia_de_un_ticket_ajeno_se_rechaza()
    {
        var (c, repo, _) = Controlador();
        // An owner pair that does not include luis makes the ticket someone else's, so the action
        // answers Forbid.
        repo.Respuestas["DuenoDeAsync"] = ((string PermisoTipo, string PermisoOrigen)?)("ana", "eva");
        Assert.IsType<ForbidResult>(await c.SugerirRespuestaIa(7));
    }

    [Fact]
    public async Task El_detalle_de_un_ticket_ajeno_se_rechaza()
    {
        var (c, repo, _) = Controlador();
        repo.Respuestas["GetDetalleAsync"] = new TicketDetalle();
        repo.Respuestas["DuenoDeAsync"] = ((string PermisoTipo, string PermisoOrigen)?)("ana", "eva");
        Assert.IsType<ForbidResult>(await c.DetalleTicket(7, Grabadora.Crear<IPlantillaCorreoService>().Falso));
    }

    [Fact]
    public async Task La_invitacion_csat_de_un_ticket_ajeno_se_rechaza()
    {
        var (c, repo, _) = Controlador();
        repo.Respuestas["DuenoDeAsync"] = ((string PermisoTipo, string PermisoOrigen)?)("ana", "eva");
        // ObtenerCsatTicket is non-public, so the test finds and invokes it by reflection, then
        // casts the returned Task<IActionResult> and awaits it.
        var m = typeof(HelpDeskController).GetMethod("ObtenerCsatTicket", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)!;
        Assert.IsType<ForbidResult>(await (Task<IActionResult>)m.Invoke(c, new object[] { 7 })!);
    }

    [Fact]
    public async Task Dividir_sin_titulo_se_rechaza_sin_tocar_el_ticket()
    {
        var (c, _, extras) = Controlador();
        // A title made only of whitespace counts as missing.
        Assert.IsType<BadRequestObjectResult>(await c.Split(7, new SplitTicketReq { TituloNuevo = " " }));
        Assert.Empty(extras.Llamadas);
    }

    [Fact]
    public async Task Soporte_solicita_y_aprueba_el_cierre_en_una_llamada_y_un_tipo_desconocido_cierra_normal()
    {
        var (c, repo, _) = Controlador("Soporte");
        repo.Respuestas["SolicitarCierreAsync"] = true;
        // The approval reports the ticket as closed, with state CERRADO and an empty message.
        repo.Respuestas["AprobarCierreAsync"] = (true, "CERRADO", "");
        var (notif, _) = Grabadora.Crear<INotificacionesService>();

        var r = await c.SolicitarCierre(9, new HelpDeskController.SolicitudCierreRequest { Tipo = "otro", Justificacion = "listo" }, SinBaseCrm.Crear(), notif);

        Assert.Equal(true, Valor(r, "cerrado"));
        // For Soporte the request and the approval run one after the other, and the unknown type
        // "otro" is stored as the normal close, CERRADO.
        Assert.Equal(new[] { "SolicitarCierreAsync", "AprobarCierreAsync" }, repo.Llamadas.Select(l => l.Metodo));
        Assert.Equal("CERRADO", repo.Llamadas[0].Args[1]);
    }

    [Fact]
    public async Task Fuera_de_soporte_el_cierre_queda_pendiente_de_aprobacion()
    {
        var (c, repo, _) = Controlador("Vendedor");
        repo.Respuestas["SolicitarCierreAsync"] = true;
        var (notif, _) = Grabadora.Crear<INotificacionesService>();

        var r = await c.SolicitarCierre(9, new HelpDeskController.SolicitudCierreRequest { Tipo = "cancelado", Justificacion = "duplicado" }, SinBaseCrm.Crear(), notif);

        Assert.Equal(true, Valor(r, "pendiente"));
        // Types are stored in upper case, so "cancelado" becomes CANCELADO. Without the Soporte
        // role only the request is made, which leaves the close pending.
        Assert.Equal("CANCELADO", Assert.Single(repo.Llamadas).Args[1]);
    }

    [Fact]
    public async Task Solo_un_supervisor_aprueba_un_cierre()
    {
        var (c, repo, _) = Controlador("Soporte");
        var (notif, _) = Grabadora.Crear<INotificacionesService>();
        // The Soporte role alone cannot approve a close: the action answers 403 without calling
        // the repository.
        Assert.Equal(403, Assert.IsType<ObjectResult>(await c.AprobarCierre(9, notif)).StatusCode);
        Assert.Empty(repo.Llamadas);
    }

    /// <summary>
    /// Gives the request a service provider whose ICrmConfigService answers every GetAsync with the
    /// given skill text, and returns that service's recorder.
    /// </summary>
    private static Grabadora ConRegla(HelpDeskController c, string? skill)
    {
        var (cfg, r) = Grabadora.Crear<ICrmConfigService>();
        r.Respuestas["GetAsync"] = skill;
        c.HttpContext.RequestServices = new ServiceCollection().AddSingleton(cfg).BuildServiceProvider();
        return r;
    }

    [Fact]
    public async Task Un_ticket_sin_asignar_va_al_miembro_menos_cargado_de_la_skill_configurada()
    {
        var (c, repo, extras) = Controlador();
        ConRegla(c, "4");
        extras.Respuestas["ElegirMiembroMenosCargadoAsync"] = "eva";

        await c.AutoAsignarPorSkillAsync(12, null);

        // The configured text "4" becomes skill 4, passed together with ticket 12. The chosen
        // member, eva, is then assigned with origin "auto(skill)".
        Assert.Equal(new object?[] { 4, 12 }, Assert.Single(extras.Llamadas).Args);
        Assert.Equal(new object?[] { 12, "eva", "auto(skill)" }, Assert.Single(repo.Llamadas).Args);
    }

    [Fact]
    public async Task Sin_skill_valida_o_con_asignado_no_se_reasigna()
    {
        var (c, repo, extras) = Controlador();
        // "cero" does not parse as a skill id, and a ticket already assigned to luis is left
        // alone; in neither case is any recorder called.
        ConRegla(c, "cero");
        await c.AutoAsignarPorSkillAsync(12, null);
        ConRegla(c, "4");
        await c.AutoAsignarPorSkillAsync(12, "luis");
        Assert.Empty(extras.Llamadas);
        Assert.Empty(repo.Llamadas);
    }
}
