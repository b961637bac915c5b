/*
 * Uses the running program's action descriptors to check which controller serves each
 * configuration route, since the module's ConfiguracionController and older copies in
 * EnlaceComercialPro.Controllers both exist. The first theory requires every action on each listed
 * template to belong to the module controller, with no two sharing an HTTP method. The second pins
 * routes that belong to one specific copy. Two more tests call the module controller as an
 * authenticated Admin to check that restore drills and logo uploads reject unsuitable input.
 */
using System.Security.Claims;
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.Extensions.DependencyInjection;
using ConfiguracionModulo = EnlaceComercialPro.Modulos.Plataforma.Controllers.ConfiguracionController;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The module's ConfiguracionController: the actions the older copy does not serve come from it, once each.</summary>
public class ConfiguracionModuloTests
{
    private static ConfiguracionModulo Controlador(IServiceProvider sp)
    {
        var http = new DefaultHttpContext { RequestServices = sp };
        // Authenticated as ana in the Admin role under a test scheme.
        http.User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "ana"), new Claim(ClaimTypes.Role, "Admin") }, "prueba"));
        var c = ActivatorUtilities.CreateInstance<ConfiguracionModulo>(sp);
        c.ControllerContext = new ControllerContext(new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(), new ControllerActionDescriptor()));
        return c;
    }

    [Theory]
    [InlineData("api/configuracion/auditoria")]
    [InlineData("api/configuracion/backup-dashboard")]
    [InlineData("api/configuracion/restore-drill")]
    [InlineData("api/configuracion/restore-drill/estado")]
    [InlineData("api/configuracion/mercadopago")]
    [InlineData("api/configuracion/mercadopago/probar")]
    [InlineData("api/configuracion/subir-logo")]
    [InlineData("api/configuracion/modulos")]
    [InlineData("api/configuracion/modulos-dev")]
    [InlineData("api/configuracion/rotar-ingest-token")]
    [InlineData("api/configuracion/whatsapp-numero-empresa")]
    [InlineData("api/configuracion/ayuda/{claveModulo}")]
    [InlineData("api/configuracion/ayuda-admin")]
    [InlineData("api/configuracion/ayuda-guardar")]
    [InlineData("api/configuracion/ayuda-eliminar")]
    [InlineData("api/configuracion/backup-settings")]
    [InlineData("api/configuracion/backup-history")]
    [InlineData("api/configuracion/force-backup")]
    [InlineData("api/configuracion/backup-files")]
    [InlineData("api/configuracion/descargar-respaldo")]
    [InlineData("api/configuracion/catalogo-contabilidad")]
    [InlineData("api/configuracion/britevex/eng-parameters")]
    [InlineData("api/configuracion/britevex/modulos-list")]
    [InlineData("api/configuracion/todos-modulos-britevex")]
    [InlineData("api/configuracion/modulos-sdk-activos")]
    [InlineData("api/configuracion/almacenes-activos")]
    [InlineData("api/configuracion/guardar-modulos-sdk")]
    [InlineData("api/configuracion/britevex/eng-parameters/update")]
    [InlineData("api/configuracion/credenciales")]
    public void La_ruta_la_sirve_el_controlador_del_modulo(string ruta)
    {
        // Templates are compared as whole strings ignoring case, so a route parameter such as
        // {claveModulo} must match exactly as written.
        var acciones = PortalHost.Instancia.Fabrica.Services.GetRequiredService<IActionDescriptorCollectionProvider>()
            .ActionDescriptors.Items.OfType<ControllerActionDescriptor>()
            .Where(a => string.Equals(a.AttributeRouteInfo?.Template, ruta, StringComparison.OrdinalIgnoreCase)).ToList();

        Assert.NotEmpty(acciones);
        Assert.All(acciones, a => Assert.Equal(typeof(ConfiguracionModulo), a.ControllerTypeInfo.AsType()));
        // Single requires each action's method constraints to name exactly one verb. If the count
        // of distinct verbs equals the number of actions, no verb is served twice on that route: a
        // GET and a POST give 2 and 2, while two GETs give 2 and 1.
        Assert.Equal(acciones.Count, acciones.Select(a => a.ActionConstraints?.OfType<Microsoft.AspNetCore.Mvc.ActionConstraints.HttpMethodActionConstraint>()
            .SelectMany(m => m.HttpMethods).Single()).Distinct().Count());
    }

    [Theory]
    [InlineData("api/configuracion/modulos-config", typeof(EnlaceComercialPro.Controllers.ConfiguracionController))]
    [InlineData("api/admin/bridge-pool/pool", typeof(EnlaceComercialPro.Controllers.BridgePoolAdminController))]
    [InlineData("api/admin/bridge-pool/add-empresa", typeof(EnlaceComercialPro.Modulos.Plataforma.Controllers.BridgePoolAdminController))]
    [InlineData("api/admin/bridge-pool/remove-empresa", typeof(EnlaceComercialPro.Modulos.Plataforma.Controllers.BridgePoolAdminController))]
    [InlineData("api/admin/bridge-pool/reprovision-schema", typeof(EnlaceComercialPro.Modulos.Plataforma.Controllers.BridgePoolAdminController))]
    public void La_ruta_la_sirve_una_sola_copia(string ruta, Type copia)
    {
        var acciones = PortalHost.Instancia.Fabrica.Services.GetRequiredService<IActionDescriptorCollectionProvider>()
            .ActionDescriptors.Items.OfType<ControllerActionDescriptor>()
            .Where(a => string.Equals(a.AttributeRouteInfo?.Template, ruta, StringComparison.OrdinalIgnoreCase)).ToList();

        Assert.NotEmpty(acciones);
        // Each listed route may be served only by the given type; the pool route stays with the
        // older bridge pool copy, while add, remove and reprovision belong to the module's copy.
        Assert.All(acciones, a => Assert.Equal(copia, a.ControllerTypeInfo.AsType()));
    }

    [Fact]
    public async Task La_prueba_de_restauracion_solo_acepta_respaldos_bck_o_Par()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();

        // A .zip path that climbs out of its folder is refused for its extension.
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador(scope.ServiceProvider).RestoreDrill("..\\otra\\copia.zip"));

        Assert.Equal("Solo se validan respaldos .bck o .Par", JsonSerializer.SerializeToElement(r.Value).GetProperty("msg").GetString());
    }

    [Fact]
    public async Task El_logo_se_rechaza_si_su_contenido_no_es_una_imagen()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        // SVG markup with an onload attribute sent under a .png name is refused as an unsupported
        // image, so the check goes by content rather than the file name.
        var datos = "<svg onload=alert(1)>"u8.ToArray();
        var archivo = new FormFile(new MemoryStream(datos), 0, datos.Length, "archivo", "logo.png");

        var r = Assert.IsType<BadRequestObjectResult>(await Controlador(scope.ServiceProvider).SubirLogo(archivo));

        Assert.Equal("Formato de imagen no admitido", JsonSerializer.SerializeToElement(r.Value).GetProperty("msg").GetString());
    }
}
