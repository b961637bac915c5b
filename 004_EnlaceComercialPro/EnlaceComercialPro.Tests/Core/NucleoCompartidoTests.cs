/*
 * Tests shared core services, some through the shared test host's container. Ownership tests cover
 * the container's guard letting an administrator through, and the policy comparing the ClienteId
 * claim with a resource's owner. The dashboard resolver maps roles to a scope. AI helpers choose a
 * model per provider, price models and read the usage connection. The WhatsApp splitter breaks a
 * webhook batch by destination number. Older controllers, the premium module and the daily company
 * updater are run directly.
 */
using System.Security.Claims;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Security;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using ClaimTypes = System.Security.Claims.ClaimTypes;

namespace EnlaceComercialPro.Tests.Core;

public class PropiedadRecursoTests
{
    /// <summary>
    /// Builds an authenticated principal, since an authentication type is given, with an optional
    /// role claim and an optional ClienteId claim.
    /// </summary>
    private static ClaimsPrincipal Usuario(string? rol = null, string? clienteId = null)
    {
        var claims = new List<Claim>();
        if (rol != null) claims.Add(new Claim(ClaimTypes.Role, rol));
        if (clienteId != null) claims.Add(new Claim("ClienteId", clienteId));
        return new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba"));
    }

    [Fact]
    public async Task ElGuardiaDelContenedorDejaPasarAlAdministradorSinConsultar()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        var guardia = scope.ServiceProvider.GetRequiredService<IResourceOwnershipGuard>();
        // The guard comes from the real container registration, and an administrator is allowed
        // for an arbitrary invoice id 1.
        Assert.Equal(OwnershipResult.Allow, await guardia.CheckAsync(Usuario(RoleConstants.Admin), ResourceType.Factura, 1));
    }

    [Fact]
    public void ElClienteSoloAlcanzaLoSuyo_ConElClaimQueEmiteElLogin()
    {
        // The result is Allow only when the claim equals the owner. A different owner gives
        // Forbid, a null owner gives NotFound, and a user without a ClienteId claim gives Forbid
        // even for owner 42.
        Assert.Equal(OwnershipResult.Allow, OwnershipPolicy.EvaluateCliente(Usuario(clienteId: "42"), 42));
        Assert.Equal(OwnershipResult.Forbid, OwnershipPolicy.EvaluateCliente(Usuario(clienteId: "42"), 7));
        Assert.Equal(OwnershipResult.NotFound, OwnershipPolicy.EvaluateCliente(Usuario(clienteId: "42"), null));
        Assert.Equal(OwnershipResult.Forbid, OwnershipPolicy.EvaluateCliente(Usuario(), 42));
    }
}

public class AlcanceTableroTests
{
    [Fact]
    public void ElAlcanceDelTableroSaleDelRol()
    {
        var admin = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Role, EnlaceComercialPro.Data.Roles.Administrador), new Claim("ClienteId", "9") }, "prueba"));
        var factura = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Role, EnlaceComercialPro.Data.Roles.Facturacion) }, "prueba"));
        // An administrator who also carries ClienteId 9 is scoped to that client rather than
        // globally, while the billing role is denied.
        Assert.Equal((DashboardScopeResolver.Alcance.Cliente, 9), DashboardScopeResolver.Resolver(admin));
        Assert.Equal(DashboardScopeResolver.Alcance.Denegado, DashboardScopeResolver.Resolver(factura).alcance);
        // An identity with no role claims resolves to Global, while a null principal is denied.
        Assert.Equal(DashboardScopeResolver.Alcance.Global, DashboardScopeResolver.Resolver(new ClaimsPrincipal(new ClaimsIdentity())).alcance);
        Assert.Equal(DashboardScopeResolver.Alcance.Denegado, DashboardScopeResolver.Resolver(null).alcance);
    }
}

public class IaCompartidaTests
{
    [Fact]
    public void ElModeloDelProveedorSaleDeSuClave_YElRetiradoSeSustituye()
    {
        var cfg = new Dictionary<string, string?> { [EnlaceConfigClaves.ModeloGemini] = "gemini-2.0-flash", [EnlaceConfigClaves.ModeloGroq] = " mi-modelo " };
        // The configured "gemini-2.0-flash" is replaced by the default model and the Groq value is
        // trimmed. An unknown provider falls back to the Claude default. Provider names match in
        // any case, as "Gemini" and "groq" show.
        Assert.Equal(IaModelos.GeminiPorOmision, IaModelos.DelProveedor("Gemini", k => cfg.GetValueOrDefault(k)));
        Assert.Equal("mi-modelo", IaModelos.DelProveedor("groq", k => cfg.GetValueOrDefault(k)));
        Assert.Equal(IaModelos.ClaudePorOmision, IaModelos.DelProveedor("otro", k => cfg.GetValueOrDefault(k)));
    }

    [Fact]
    public void ElPrecioDelEmbeddingEsElDeLaTablaDeModelos()
    {
        // A known model returns its pair from the table, and an unknown provider returns null
        // rather than a zero price.
        Assert.Equal((0.50, 3.0), PricingIa.Buscar("gemini", "gemini-3.6-flash"));
        Assert.Null(PricingIa.Buscar("otro", "x"));
    }

    [Fact]
    public void LaCuentaDeUsoLeeLaCadenaGlobal_YLaEmpresaDeLaConexion()
    {
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["ConnectionStrings:EnlaceNegocio"] = "Server=s;Initial Catalog=Global" }).Build();
        // The global connection comes from ConnectionStrings:EnlaceNegocio and is returned as
        // empty rather than null when missing. The company is the Database value, and text that is
        // not a connection string gives null.
        Assert.Equal("Server=s;Initial Catalog=Global", IaUsoBase.ConexionGlobal(cfg));
        Assert.Equal("", IaUsoBase.ConexionGlobal(new ConfigurationBuilder().Build()));
        Assert.Equal("Ventas", IaUsoBase.EmpresaDe("Server=s;Database=Ventas"));
        Assert.Null(IaUsoBase.EmpresaDe("no es una cadena"));
    }
}

public class WhatsAppNumerosTests
{
    [Fact]
    public void ElLoteSeDividePorNumeroDestino()
    {
        const string cuerpo = "{\"object\":\"whatsapp_business_account\",\"entry\":[{\"id\":\"1\",\"changes\":[" +
            "{\"value\":{\"metadata\":{\"display_phone_number\":\"+52 55 1111\"}}}," +
            "{\"value\":{\"metadata\":{\"display_phone_number\":\"52552222\"}}}]}]}";
        var partes = WhatsAppNumeros.DividirPorNumero(cuerpo);
        // Two changes under one entry yield two parts, and numbers are reduced to digits, so "+52
        // 55 1111" becomes "52551111".
        Assert.Equal(new[] { "52551111", "52552222" }, partes.Select(p => p.numero));
    }
}

public class ControladoresAntiguosTests
{
    [Fact]
    public void ClonarPlantilla_PideOrigenYDestino_YElOrigenDebeExistirEnLaBoveda()
    {
        // Built without dependencies. A request without Destino gets 400, and a source name that
        // cannot exist gets 404.
        var c = new EnlaceComercialPro.Controllers.PlantillasController();
        Assert.IsType<Microsoft.AspNetCore.Mvc.BadRequestObjectResult>(c.ClonarPlantilla(new EnlaceComercialPro.Models.ClonarPlantillaReq { Origen = "a.html" }));
        Assert.IsType<Microsoft.AspNetCore.Mvc.NotFoundObjectResult>(c.ClonarPlantilla(new EnlaceComercialPro.Models.ClonarPlantillaReq { Origen = "no-existe-" + Guid.NewGuid() + ".html", Destino = "copia" }));
    }

    [Fact]
    public void ElMiniErpPremiumSeNiegaAlRolTI()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();
        // Built from the container so its dependencies resolve. The role claim type is written in
        // full because this file's alias points at the System ClaimTypes.
        var c = Microsoft.Extensions.DependencyInjection.ActivatorUtilities.CreateInstance<EnlaceComercialPro.Controllers.ComercialPremium.ComercialPremiumController>(scope.ServiceProvider);
        c.ControllerContext = new Microsoft.AspNetCore.Mvc.ControllerContext
        {
            HttpContext = new Microsoft.AspNetCore.Http.DefaultHttpContext
            {
                User = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(EnlaceComercialPro.Services.ClaimTypes.Role, "TI") }, "prueba")),
            },
        };
        Assert.IsType<Microsoft.AspNetCore.Mvc.ForbidResult>(c.Index());
    }
}

public class ActualizadorEmpresasTests
{
    [Fact]
    public void LaPasadaDiariaCorreDelArranque_YSinBasesNoFalla()
    {
        var sp = PortalHost.Instancia.Fabrica.Services;
        // Single fails unless the updater is registered exactly once as a hosted service.
        var servicio = sp.GetServices<Microsoft.Extensions.Hosting.IHostedService>().OfType<EnlaceComercialPro.Services.Maestra.ActualizadorEmpresasService>().Single();
        // The test passes as long as no exception escapes the full pass on the test host.
        servicio.ActualizarTodas(CancellationToken.None);
    }
}
