/*
 * Checks how the CRM database context reads the program's settings, how its catalog cache is
 * invalidated, and how the CRM authorization policies decide. Contexto builds a CrmDbContext from
 * in-memory settings whose connection string may be absent and whose CRM database name is
 * CrmPrueba. Autoriza builds a fresh service provider with the CRM policies for each check.
 * Without a connection string the context reports no connection, refuses to hand out a string, and
 * reports the skipped schema step as a notice instead of throwing.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Services.Crm;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The CRM connection from the program's settings, its cache, and the CRM policies.</summary>
public class ModuloCrmTests
{
    private static CrmDbContext Contexto(string? cadena = null) => new(new ConfigurationBuilder()
        .AddInMemoryCollection(new Dictionary<string, string?> { ["Sql:CrmConnectionString"] = cadena, ["Sql:CrmDatabase"] = "CrmPrueba" })
        .Build());

    [Fact]
    public void ElPrograma_RegistraLaConexionCrmYElOutbox_SinCadenaConfigurada()
    {
        using var scope = PortalHost.Instancia.Fabrica.Services.CreateScope();

        Assert.IsType<OutboxService>(scope.ServiceProvider.GetRequiredService<IOutboxService>());
        // The test host's settings carry no CRM string, so the registered context reports no
        // connection.
        Assert.False(scope.ServiceProvider.GetRequiredService<ICrmDbContext>().HayConexionCrm);
    }

    [Fact]
    public void SinCadenaCrm_NoHayConexion_YElEsquemaSeOmiteSinFallar()
    {
        var db = Contexto();
        var avisos = new List<string>();

        Assert.False(db.HayConexionCrm);
        Assert.Throws<InvalidOperationException>(() => db.ConnectionString);
        db.AsegurarEsquema(avisos.Add);
        Assert.Single(avisos);
    }

    [Fact]
    public void ServidorInalcanzable_LasMigracionesDevuelvenElError_SinLanzar()
    {
        var avisos = new List<string>();

        // Port 1 with a one-second timeout cannot be reached, and the failure comes back in the
        // result instead of as an exception.
        var r = CrmMigrationService.Aplicar("Server=127.0.0.1,1;Database=CrmPrueba;User ID=sa;Password=x;Connect Timeout=1", "CrmPrueba", avisos.Add);

        Assert.False(r.Successful);
        Assert.NotNull(r.Error);
    }

    [Fact]
    public void ConCadena_ElCatalogoEsLaBaseCrm()
    {
        var db = Contexto("Server=srv;Database=Otra;User Id=u;Password=p;TrustServerCertificate=true");

        Assert.True(db.HayConexionCrm);
        // The Database in the string is Otra, yet the catalog becomes the configured CrmPrueba.
        Assert.Contains("Initial Catalog=CrmPrueba", db.ConnectionString);
    }

    [Fact]
    public async Task CambioGuardado_InvalidaSoloLaCacheDeEsaBase()
    {
        var db = Contexto();
        var llamadas = 0;
        Task<string?> Fabrica() { llamadas++; return Task.FromResult<string?>("v"); }

        await CrmCache.GetOrAddCatalogoAsync("CrmPrueba", "etapas", Fabrica);
        await CrmCache.GetOrAddCatalogoAsync("OtraBase", "etapas", Fabrica);
        // First use of each base makes 2 factory calls. The save change drops only CrmPrueba's
        // entry, so its reread makes 3, while OtraBase stays cached.
        db.CambioSaveChange("CrmPrueba", 5);
        await CrmCache.GetOrAddCatalogoAsync("CrmPrueba", "etapas", Fabrica);
        await CrmCache.GetOrAddCatalogoAsync("OtraBase", "etapas", Fabrica);

        Assert.Equal(3, llamadas);
    }

    private static async Task<bool> Autoriza(string politica, params Claim[] claims)
    {
        var sp = new ServiceCollection().AddLogging().AddCrmPolicies().BuildServiceProvider();
        var usuario = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba"));
        return (await sp.GetRequiredService<IAuthorizationService>().AuthorizeAsync(usuario, politica)).Succeeded;
    }

    [Fact]
    public async Task PoliticaLectura_AceptaRolOPermisoDelModulo()
    {
        Assert.True(await Autoriza(CrmPolicies.Read, new Claim(ClaimTypes.Role, CrmRoles.Admin)));
        // The Permisos claim is a comma-separated list. The module permission counts anywhere in
        // it, and a list without it is refused.
        Assert.True(await Autoriza(CrmPolicies.Read, new Claim("Permisos", "Ventas, " + CrmPermisos.ModuloCrm)));
        Assert.False(await Autoriza(CrmPolicies.Read, new Claim("Permisos", "Ventas")));
    }

    [Fact]
    public void PostVenta_ElGerenteComercialVeTodo_ElRestoSoloLoSuyo()
    {
        var gerenteComercial = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Surname, "Ruiz"), new Claim(ClaimTypes.Role, CrmRoles.GerenteComercial) }, "prueba"));
        var agente = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Surname, "Lopez") }, "prueba"));

        // A null filter means every owner; for other users the filter is their surname.
        Assert.Null(gerenteComercial.FiltroDuenoPostVenta());
        Assert.Equal("Lopez", agente.FiltroDuenoPostVenta());
    }

    [Fact]
    public async Task EditarTodos_SoloPorRol()
    {
        // The module permission alone is not enough; only the role grants it.
        Assert.False(await Autoriza(CrmPolicies.EditarTodos, new Claim("Permisos", CrmPermisos.ModuloCrm)));
        Assert.True(await Autoriza(CrmPolicies.EditarTodos, new Claim(ClaimTypes.Role, CrmRoles.CrmAdmin)));
    }

    [Fact]
    public async Task PoliticasSinReglaPropia_UsanLaDeConfiguracionYLaDeLectura()
    {
        // ConfiguracionRead needs the configuration permission, while ClientesLorlerel is granted
        // by the module permission.
        Assert.True(await Autoriza(CrmPolicies.ConfiguracionRead, new Claim("Permisos", CrmPermisos.Configuracion)));
        Assert.False(await Autoriza(CrmPolicies.ConfiguracionRead, new Claim("Permisos", CrmPermisos.ModuloCrm)));
        Assert.True(await Autoriza(CrmPolicies.ClientesLorlerel, new Claim("Permisos", CrmPermisos.ModuloCrm)));
    }
}
