/*
 * Drives the module's SystemController with a hand-built HTTP context and a company pool filled in
 * memory, plus the setup that registers the first company. Sistema sets the user's name, role and
 * optional company claim; PoolCon fills a fresh registry. Together they show that a company is
 * selected only when it is both registered and one of the user's companies. They also show that a
 * switch outside the pool without an active company is refused, and that the first company becomes
 * the default bridge and writes a state file.
 */
using System.Net;
using System.Security.Claims;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The module SystemController (company pool) and the initial-company setup.</summary>
public class SistemaEmpresaTests
{
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// The user is always "ana" with the given role. The UserEmpresaId claim is added only when a
    /// company is passed. The remote address is loopback and services come from the given scope.
    /// </summary>
    private static SystemController Sistema(IServiceProvider sp, string rol, string? empresaUsuario = null)
    {
        var claims = new List<Claim> { new(ClaimTypes.Name, "ana"), new(ClaimTypes.Role, rol) };
        if (empresaUsuario != null) claims.Add(new Claim("UserEmpresaId", empresaUsuario));
        var http = new DefaultHttpContext { RequestServices = sp, User = new ClaimsPrincipal(new ClaimsIdentity(claims, "prueba")) };
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        var c = ActivatorUtilities.CreateInstance<SystemController>(sp);
        c.ControllerContext = new ControllerContext { HttpContext = http };
        return c;
    }

    /// <summary>
    /// Each name fills EmpresaId, DisplayName and DbName alike, and every endpoint uses port 5001;
    /// calling it with no names gives an empty pool.
    /// </summary>
    private static BridgePoolRegistry PoolCon(params string[] empresas)
    {
        var pool = new BridgePoolRegistry(NullLogger<BridgePoolRegistry>.Instance, new ConfigurationBuilder().Build());
        foreach (var e in empresas)
            pool.Register(new BridgePoolRegistry.BridgeEndpoint { EmpresaId = e, DisplayName = e, DbName = e, Port = 5001 });
        return pool;
    }

    [Fact]
    public void El_pool_no_resuelve_una_empresa_que_no_tiene_registrada()
    {
        var pool = PoolCon("Ventas", "Compras");

        // Resolving a name that was never registered returns null, not some other company.
        Assert.Null(pool.Resolve("Otra"));
        Assert.Equal("Compras", pool.Resolve("Compras")!.EmpresaId);
    }

    [Fact]
    public void Elegir_empresa_del_pool_pone_la_cookie_solo_si_es_la_del_usuario()
    {
        using var scope = Programa.CreateScope();
        var pool = PoolCon("Ventas", "Compras");

        // A user whose company is Compras asks for Ventas and gets 403.
        var ajena = Sistema(scope.ServiceProvider, "Vendedor", "Compras").SelectEmpresaPool(new SelectEmpresaPoolRequest { EmpresaId = "Ventas" }, pool);
        Assert.Equal(403, Assert.IsType<ObjectResult>(ajena).StatusCode);

        var propia = Sistema(scope.ServiceProvider, "Vendedor", "Ventas");
        Assert.IsType<OkObjectResult>(propia.SelectEmpresaPool(new SelectEmpresaPoolRequest { EmpresaId = "Ventas" }, pool));
        // The user's own company is accepted, and the response sets the ECP_Empresa cookie to it.
        Assert.StartsWith("ECP_Empresa=Ventas", propia.Response.Headers.SetCookie.ToString());
    }

    [Fact]
    public void Elegir_empresa_del_pool_acepta_cualquiera_de_las_empresas_del_usuario()
    {
        using var scope = Programa.CreateScope();
        // The company claim can list several companies separated by commas, with spaces; Ventas is
        // second in the list and is still accepted.
        var r = Sistema(scope.ServiceProvider, "Vendedor", "Compras, Ventas")
            .SelectEmpresaPool(new SelectEmpresaPoolRequest { EmpresaId = "Ventas" }, PoolCon("Ventas", "Compras"));

        Assert.IsType<OkObjectResult>(r);
    }

    [Fact]
    public async Task Cambiar_a_una_base_fuera_del_pool_sin_empresa_activa_se_rechaza()
    {
        using var scope = Programa.CreateScope();
        // Admin role, empty pool and no active company: a database outside the pool cannot be
        // switched to.
        var r = await Sistema(scope.ServiceProvider, "Admin").SwitchEmpresa(
            new SwitchEmpresaRequest { DbName = "Otra" }, PoolCon(), scope.ServiceProvider.GetRequiredService<CambioEmpresaFisicoServicio>());

        var cuerpo = JsonSerializer.SerializeToElement(Assert.IsType<BadRequestObjectResult>(r).Value);
        // The refusal's code asks for the company header rather than reporting an unknown
        // database.
        Assert.Equal("EMPRESA_HEADER_REQUIRED", cuerpo.GetProperty("code").GetString());
    }

    [Fact]
    public async Task La_empresa_inicial_queda_como_puente_por_defecto_y_escribe_su_estado()
    {
        // A unique temporary path, so runs never share a state file; the finally block deletes it.
        var ruta = Path.Combine(Path.GetTempPath(), $"estado-{Guid.NewGuid():N}.json");
        var pool = PoolCon();
        try
        {
            var msg = await EmpresaInicialSetup.RegistrarAsync(
                "Server=127.0.0.1,1;Database=Ventas;User ID=sa;Password=x;Connect Timeout=1", pool, NullLogger.Instance, ruta);

            // The returned message marks the company as "(pendiente)".
            Assert.Contains("(pendiente)", msg);
            var ep = pool.GetDefault()!;
            // The first company becomes the pool's default endpoint, registered as Ventas on port
            // 5001.
            Assert.Equal(("Ventas", 5001), (ep.EmpresaId, ep.Port));
            using var estado = JsonDocument.Parse(File.ReadAllText(ruta));
            // The written state file records the database name.
            Assert.Equal("Ventas", estado.RootElement.GetProperty("DbName").GetString());
        }
        finally { File.Delete(ruta); }
    }
}
