/*
 * Exercises the platform's administration controllers as the running program's dependency
 * container builds them. A helper creates each controller with a faked HTTP context: a loopback
 * client, an optional signed-in user ana with one role, and extra constructor arguments for
 * anything a test replaces. Results are serialized to JSON elements so tests read response fields
 * by name. A DispatchProxy stands in for replaced repositories and services and records their
 * calls, so the test can check which arguments reached them. Some services come from the root
 * provider and keep state across tests, so those tests use fresh tokens or random addresses.
 */
using System.Net;
using System.Security.Claims;
using System.Text.Json;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using BridgePoolAdminController = EnlaceComercialPro.Controllers.BridgePoolAdminController;
using ConfiguracionController = EnlaceComercialPro.Controllers.ConfiguracionController;
using ConfiguracionModulo = EnlaceComercialPro.Modulos.Plataforma.Controllers.ConfiguracionController;
using UsuariosModulo = EnlaceComercialPro.Modulos.Plataforma.Controllers.UsuariosController;
using SystemController = EnlaceComercialPro.Modulos.Plataforma.Controllers.SystemController;
using EnlaceComercialPro.Controllers;
using EnlaceComercialPro.Controllers.Crm;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Shield;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Tests.Plataforma;

/// <summary>The platform's admin jobs, each through its controller as the program's container builds it.</summary>
public class AdministracionTests
{
    /// <summary>
    /// The host is one shared instance, so singletons resolved here keep their state between tests,
    /// while request-scoped services need a scope.
    /// </summary>
    private static IServiceProvider Programa => PortalHost.Instancia.Fabrica.Services;

    /// <summary>
    /// A null rol gives an identity with no authentication type, so the user is anonymous;
    /// otherwise ana is authenticated under scheme "prueba" with exactly that role. preparar runs
    /// before the controller is created so header or claim changes are in place, and args supply
    /// constructor parameters that ActivatorUtilities would otherwise resolve from sp.
    /// </summary>
    private static T Controlador<T>(IServiceProvider sp, string? rol, Action<DefaultHttpContext>? preparar = null, params object[] args)
        where T : ControllerBase
    {
        var http = new DefaultHttpContext { RequestServices = sp };
        // A loopback remote address makes the request look local unless a test adds forwarding
        // headers.
        http.Connection.RemoteIpAddress = IPAddress.Loopback;
        http.User = rol == null ? new ClaimsPrincipal(new ClaimsIdentity())
            : new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "ana"), new Claim(ClaimTypes.Role, rol) }, "prueba"));
        preparar?.Invoke(http);
        var c = ActivatorUtilities.CreateInstance<T>(sp, args);
        // Empty route data and an empty descriptor are enough for actions that read only the HTTP
        // context and the user.
        c.ControllerContext = new ControllerContext(new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(), new Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor()));
        return c;
    }

    /// <summary>
    /// Casts to ObjectResult, so it throws on results without a body such as RedirectResult;
    /// serializing the value lets anonymous response objects be read by property name.
    /// </summary>
    private static JsonElement Json(IActionResult r) => JsonSerializer.SerializeToElement(((ObjectResult)r).Value);

    /// <summary>
    /// A configuration holding only the Cadena connection string, handed to controllers in place of
    /// the program's own configuration.
    /// </summary>
    private static IConfiguration Cadena(string cadena) =>
        new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { ["ConnectionStrings:Cadena"] = cadena }).Build();

    [Fact]
    public void SqlBootstrap_solo_deja_cambiar_a_un_admin_desde_este_equipo()
    {
        using var scope = Programa.CreateScope();
        var cfg = Cadena(@"Server=.\SQLEXPRESS;Database=Ecp;User ID=sa;Password=x");

        // An Admin on a loopback connection may switch; the User ID=sa in the string is reported
        // as saDetected and its Server part as currentServer.
        var local = Json(Controlador<SqlBootstrapController>(scope.ServiceProvider, "Admin", null, cfg).GetStatus());
        Assert.True(local.GetProperty("puedeCambiar").GetBoolean());
        Assert.True(local.GetProperty("saDetected").GetBoolean());
        Assert.Equal(@".\SQLEXPRESS", local.GetProperty("currentServer").GetString());

        // Same Admin and loopback connection, but an X-Forwarded-For header with an outside
        // address makes the request count as not local, so switching is refused.
        var tunel = Json(Controlador<SqlBootstrapController>(scope.ServiceProvider, "Admin", h => h.Request.Headers["X-Forwarded-For"] = "203.0.113.9", cfg).GetStatus());
        Assert.False(tunel.GetProperty("puedeCambiar").GetBoolean());

        var otroRol = Json(Controlador<SqlBootstrapController>(scope.ServiceProvider, "Vendedor", null, cfg).GetStatus());
        // A role other than Admin gets a reason that mentions the Admin role.
        Assert.Contains("rol Admin", otroRol.GetProperty("motivo").GetString());
    }

    [Fact]
    public void SqlBootstrap_status_no_devuelve_la_clave_sugerida()
    {
        using var scope = Programa.CreateScope();
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["ConnectionStrings:Cadena"] = @"Server=.\SQLEXPRESS;Database=Ecp",
            ["EcpAppLogin:SuggestedPassword"] = "Clave-Sugerida-1"
        }).Build();

        var estado = Json(Controlador<SqlBootstrapController>(scope.ServiceProvider, "Admin", null, cfg).GetStatus());

        // The whole raw JSON is searched, so the suggested password must appear in no field at
        // all.
        Assert.DoesNotContain("Clave-Sugerida-1", estado.GetRawText());
    }

    [Fact]
    public async Task SqlBootstrap_rechaza_otra_instancia_antes_de_tocar_SQL()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<SqlBootstrapController>(scope.ServiceProvider, "Admin", null, Cadena(@"Server=.\SQLEXPRESS;Database=Ecp"));

        // The requested instance differs from the configured .\SQLEXPRESS, so the request is
        // refused with code INSTANCIA_DISTINTA before any SQL connection; the password is
        // therefore never tried.
        var r = await c.TestSa(new BootstrapRequest { SaPassword = "x", ServerInstance = @"otro-servidor\SQL2019" });

        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Equal("INSTANCIA_DISTINTA", Json(r).GetProperty("code").GetString());
    }

    [Fact]
    public void La_instancia_del_bootstrap_es_la_configurada()
    {
        // No requested instance falls back to the configured one; an empty configured value takes
        // the requested "srv01"; a blank request with nothing configured yields
        // INSTANCIA_REQUERIDA as the first item of the error tuple.
        var sinPedir = PeticionLocal.ResolverInstanciaSql(null, @".\SQLEXPRESS", PeticionLocal.MismaInstanciaSql);
        Assert.Null(sinPedir.error);
        Assert.Equal(@".\SQLEXPRESS", sinPedir.instancia);
        var sinConfigurar = PeticionLocal.ResolverInstanciaSql("srv01", "", PeticionLocal.MismaInstanciaSql);
        Assert.Null(sinConfigurar.error);
        Assert.Equal("srv01", sinConfigurar.instancia);
        Assert.Equal("INSTANCIA_REQUERIDA", PeticionLocal.ResolverInstanciaSql(" ", null, PeticionLocal.MismaInstanciaSql).error?.Item1);
    }

    [Fact]
    public void Actualizaciones_pide_una_busqueda_sin_base_y_su_pagina_se_encuentra()
    {
        using var scope = Programa.CreateScope();
        // The updates state receives a live UTC clock and version "1.0.0" directly as a
        // constructor argument instead of from the container.
        var c = Controlador<ActualizacionesController>(scope.ServiceProvider, "Admin", null, new ActualizacionesEstado(() => DateTime.UtcNow, "1.0.0"));

        // The first search is captured before a second one runs at once; the first must answer ok
        // true and the immediate second ok false.
        var r = Json(c.Buscar().GetAwaiter().GetResult());
        Assert.False(Json(c.Buscar().GetAwaiter().GetResult()).GetProperty("ok").GetBoolean());
        Assert.True(r.GetProperty("ok").GetBoolean());

        // Index must name a view that the Razor engine can find as a main page for controller
        // Actualizaciones.
        var vista = (ViewResult)c.Index();
        var motor = scope.ServiceProvider.GetRequiredService<IRazorViewEngine>();
        Assert.True(motor.FindView(new ActionContext(c.HttpContext, new Microsoft.AspNetCore.Routing.RouteData(
            new Microsoft.AspNetCore.Routing.RouteValueDictionary { ["controller"] = "Actualizaciones" }), new Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor()),
            vista.ViewName!, isMainPage: true).Success);
    }

    [Fact]
    public void El_vigilante_lista_las_IP_con_mas_puntos_y_banea_al_llegar_al_umbral()
    {
        var almacen = Programa.GetRequiredService<ISecurityReputationStore>();
        var ip = $"198.51.100.{Random.Shared.Next(1, 250)}";

        // Registrar returns the running score and whether the address is now banned: 3 points stay
        // unbanned, and adding 9 gives 12 and a ban.
        Assert.Equal((3, false), almacen.Registrar(ip, 3, "escaneo", 600, 10, 60));
        Assert.Equal((12, true), almacen.Registrar(ip, 9, "fuerza_bruta", 600, 10, 60));
        Assert.True(almacen.EstaBaneado(ip));

        using var scope = Programa.CreateScope();
        // The top list, limited to 200 rows, must hold this address with the accumulated 12 and
        // the latest signal, fuerza_bruta.
        var top = Json(Controlador<SeguridadController>(scope.ServiceProvider, "SuperAdmin").WatchdogTop(200))
            .GetProperty("rows").EnumerateArray().First(r => r.GetProperty("ip").GetString() == ip);
        Assert.Equal(12, top.GetProperty("score").GetInt32());
        Assert.Equal("fuerza_bruta", top.GetProperty("senal").GetString());

        var sinRol = Controlador<SeguridadController>(scope.ServiceProvider, "Vendedor").WatchdogTop();
        // A Vendedor is refused with an ObjectResult carrying status 403.
        Assert.Equal(403, ((ObjectResult)sinRol).StatusCode);
    }

    /// <summary>
    /// Accepts only user ana with code 123456 and rejects every backup code. The setup members
    /// throw NotSupportedException, so any call the second step should not make fails the test.
    /// </summary>
    private sealed class TotpFalso : ITotp2FAService
    {
        public Task<bool> ValidarCodigoAsync(string usuario, string codigo) => Task.FromResult(usuario == "ana" && codigo == "123456");
        public Task<bool> ValidarBackupAsync(string usuario, string codigoBackup) => Task.FromResult(false);
        public Task<(string secreto, string otpUri, string[] backupCodes)> IniciarSetupAsync(string usuario, string emisor = "") => throw new NotSupportedException();
        public Task<bool> ConfirmarSetupAsync(string usuario, string codigo) => throw new NotSupportedException();
        public Task DesactivarAsync(string usuario) => throw new NotSupportedException();
        public Task<bool> EstaHabilitadoAsync(string usuario) => throw new NotSupportedException();
        public Task<(string secreto, string otpUri)?> ObtenerSetupPendienteAsync(string usuario, string emisor = "") => throw new NotSupportedException();
    }

    private static AccountTotpController Totp(IServiceProvider sp, string? marca)
    {
        // A null role: the second step runs before sign-in completes, so the principal is
        // anonymous.
        var c = Controlador<AccountTotpController>(sp, null, null, new TotpFalso());
        c.TempData = sp.GetRequiredService<ITempDataDictionaryFactory>().GetTempData(c.HttpContext);
        if (marca != null)
        {
            // The keys the sign-in (AccountController.GuardarPreAuth) leaves for the second step.
            c.TempData["preAuthUserName"] = "ana";
            // Claims are stored as a JSON array of [type, value] pairs.
            c.TempData["preAuthClaims"] = JsonSerializer.Serialize(new[] { new[] { ClaimTypes.Name, "ana" } });
            c.TempData["preAuthReturn"] = "/Welcome";
            // marca is the pre-auth time in round-trip "O" format; a null marca leaves TempData
            // empty, as if the first step never happened.
            c.TempData["preAuthTimestamp"] = marca;
        }
        return c;
    }

    [Fact]
    public async Task El_segundo_paso_del_login_firma_con_el_codigo_correcto()
    {
        using var scope = Programa.CreateScope();

        // The right code with a fresh stamp redirects to the stored preAuthReturn.
        var ok = await Totp(scope.ServiceProvider, DateTime.UtcNow.ToString("O")).Totp("123456");
        Assert.Equal("/Welcome", Assert.IsType<RedirectResult>(ok).Url);

        // A separate controller with its own TempData tries a wrong code, which re-renders the
        // view with the error set in ViewBag.
        var mal = Totp(scope.ServiceProvider, DateTime.UtcNow.ToString("O"));
        Assert.IsType<ViewResult>(await mal.Totp("000000"));
        Assert.Equal("C\u00f3digo TOTP incorrecto.", mal.ViewBag.Error);
    }

    [Fact]
    public async Task El_segundo_paso_sin_preautenticacion_o_vencido_vuelve_al_login()
    {
        using var scope = Programa.CreateScope();

        Assert.Equal("/Account/Login", Assert.IsType<RedirectResult>(await Totp(scope.ServiceProvider, null).Totp("123456")).Url);
        // A stamp six minutes old is treated as expired, like a missing pre-auth; both send the
        // user back to the login page.
        var vencido = DateTime.UtcNow.AddMinutes(-6).ToString("O");
        Assert.Equal("/Account/Login", Assert.IsType<RedirectResult>(await Totp(scope.ServiceProvider, vencido).Totp("123456")).Url);
    }

    [Fact]
    public void El_pool_de_empresas_responde_sin_puentes_registrados()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<SystemController>(scope.ServiceProvider, "Admin");

        // The registry is passed in from the scope; with no bridges registered the response must
        // still report success and an array of companies.
        var r = Json(c.GetEmpresaPool(scope.ServiceProvider.GetRequiredService<BridgePoolRegistry>()));

        Assert.True(r.GetProperty("success").GetBoolean());
        Assert.Equal(JsonValueKind.Array, r.GetProperty("empresas").ValueKind);
    }

    [Fact]
    public void Los_hostnames_del_tunel_rechazan_lo_que_no_es_un_host()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<CloudflareTunnelController>(scope.ServiceProvider, "Admin");

        // An empty request is a bad request, while a full URL with scheme and port and a string
        // with a space are both rejected, giving ok false with two rejected entries.
        Assert.IsType<BadRequestObjectResult>(c.SetHostnames(new CloudflareTunnelController.HostnamesRequest()));
        var r = Json(c.SetHostnames(new CloudflareTunnelController.HostnamesRequest { Hostnames = new() { "https://erp.ejemplo.mx:443", "no valido" } }));
        Assert.False(r.GetProperty("ok").GetBoolean());
        Assert.Equal(2, r.GetProperty("rejected").GetArrayLength());
    }

    [Fact]
    public async Task Solo_se_descargan_respaldos_bck_o_Par_y_la_politica_pide_la_hora()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<ConfiguracionModulo>(scope.ServiceProvider, "Admin");

        // A blank name is refused outright; a relative path that climbs out of its folder with a
        // .bak extension is refused for its extension.
        Assert.IsType<BadRequestObjectResult>(await c.DescargarRespaldo(" "));
        var ajeno = await c.DescargarRespaldo("..\\..\\Backup_Ecp.bak");
        Assert.Equal("Solo se permiten descargar archivos de respaldo (.bck o .Par)", Json(Assert.IsType<BadRequestObjectResult>(ajeno)).GetProperty("msg").GetString());

        // A missing time fails validation with a message about the time format.
        var politica = await c.UpdateBackupSettings(new EnlaceComercialPro.Modulos.Plataforma.Modelos.BackupSettingsRequest { Time = null });
        Assert.StartsWith("La hora debe tener formato", Json(Assert.IsType<BadRequestObjectResult>(politica)).GetProperty("msg").GetString());
    }

    [Fact]
    public async Task Sin_conexion_el_catalogo_de_modulos_esta_vacio()
    {
        using var scope = Programa.CreateScope();

        // The older ConfiguracionController from EnlaceComercialPro.Controllers: with no database
        // connection its module catalogue is an empty JSON array.
        var r = Json(await Controlador<ConfiguracionController>(scope.ServiceProvider, "Admin").GetModulosConfig());

        Assert.Equal(0, r.GetArrayLength());
    }

    [Fact]
    public async Task El_admin_ve_las_sesiones_vivas_y_un_cierre_sin_usuario_se_rechaza()
    {
        using var scope = Programa.CreateScope();
        // The session service comes from the root provider, so the session registered here is
        // visible to the controller built in the scope.
        var sesiones = Programa.GetRequiredService<ActiveSessionService>();
        var token = Guid.NewGuid().ToString("N");
        sesiones.RegistrarSesion(token, "beto", "Beto Ruiz", "Vendedor", "10.0.0.8");
        var c = Controlador<UsuariosModulo>(scope.ServiceProvider, "Admin");

        // The list identifies sessions by the first seven characters of the token, never the whole
        // token.
        Assert.Contains(Json(c.GetSesiones()).GetProperty("sesiones").EnumerateArray(), x => x.GetProperty("sessionId").GetString() == token[..7]);
        // Closing with only a token and no user gives a bare BadRequestResult, and the token is
        // not marked as kicked.
        Assert.IsType<BadRequestResult>(await c.CerrarSesion(new UsuariosModulo.CerrarSesionRequest { SessionToken = token }));
        Assert.False(sesiones.IsTokenKicked(token));
    }

    [Fact]
    public async Task El_pool_de_puentes_sugiere_un_puerto_libre_y_pide_credenciales_para_probar_SQL()
    {
        using var scope = Programa.CreateScope();
        var c = Controlador<BridgePoolAdminController>(scope.ServiceProvider, "Admin");

        var puerto = Json(await c.GetPortSuggestion());
        Assert.True(puerto.GetProperty("ok").GetBoolean());
        // The suggested port must fall between 5002 and 5099 inclusive.
        Assert.InRange(puerto.GetProperty("suggestedPort").GetInt32(), 5002, 5099);

        // Testing SQL with a user but no password answers ok false.
        var prueba = Json(await c.TestSql(new BridgePoolAdminController.SqlTestRequest { Instance = @".\SQLEXPRESS", User = "sa" }));
        Assert.False(prueba.GetProperty("ok").GetBoolean());
    }

    /// <summary>
    /// Logs each call's method name and arguments and answers with an empty result, so a controller
    /// can run against an interface with no real implementation. DispatchProxy.Create requires this
    /// class to be public, not sealed, and to have a parameterless constructor.
    /// </summary>
    public class LlamadasRegistradas : System.Reflection.DispatchProxy
    {
        public readonly List<(string Metodo, object?[] Args)> Llamadas = new();

        protected override object? Invoke(System.Reflection.MethodInfo? metodo, object?[]? args)
        {
            Llamadas.Add((metodo!.Name, args!));
            // A non-generic return type gets a completed Task, which covers methods that return
            // plain Task.
            if (!metodo.ReturnType.IsGenericType) return Task.CompletedTask;
            var tipo = metodo.ReturnType.GetGenericArguments()[0];
            // For Task<T>, DashboardMetrics gets a new instance; any other T is taken as a generic
            // collection whose first type argument is the element, so Task<IEnumerable<Saldo>>
            // answers an empty Saldo array.
            object valor = tipo == typeof(EnlaceComercialPro.Models.DashboardMetrics)
                ? new EnlaceComercialPro.Models.DashboardMetrics() : Array.CreateInstance(tipo.GetGenericArguments()[0], 0);
            // Task.FromResult is closed over T by reflection because T is known only at run time.
            return typeof(Task).GetMethod(nameof(Task.FromResult))!.MakeGenericMethod(tipo).Invoke(null, new[] { valor });
        }
    }

    [Fact]
    public async Task El_tablero_de_un_cliente_solo_consulta_sus_propios_saldos()
    {
        using var scope = Programa.CreateScope();
        // The proxy returned derives from LlamadasRegistradas, hence the cast through object to
        // read its log.
        var repo = System.Reflection.DispatchProxy.Create<EnlaceComercialPro.Repositories.IDashboardRepository, LlamadasRegistradas>();
        var registro = (LlamadasRegistradas)(object)repo;

        // Role "cliente" plus a claim of client id 42 under InternalApi.ClaimClienteId.
        var cliente = Controlador<DashboardController>(scope.ServiceProvider, "cliente",
            h => ((ClaimsIdentity)h.User.Identity!).AddClaim(new Claim(InternalApi.ClaimClienteId, "42")), repo);
        await cliente.GetSaldosCliente(7, 5, 2026);
        var admin = Controlador<DashboardController>(scope.ServiceProvider, "admin", null, repo);
        await admin.GetSaldosCliente(7, 5, 2026);

        // The client asked for client 7, but the repository received its own 42 after month 5 and
        // year 2026; the admin's request for 7 passes through unchanged.
        Assert.Equal(new object?[] { 5, 2026, 42 }, registro.Llamadas[0].Args);
        Assert.Equal(new object?[] { 5, 2026, 7 }, registro.Llamadas[1].Args);
    }

    [Fact]
    public async Task Las_facturas_de_un_pago_se_limitan_al_cliente_que_las_pide()
    {
        using var scope = Programa.CreateScope();
        var repo = System.Reflection.DispatchProxy.Create<EnlaceComercialPro.Repositories.IDashboardRepository, LlamadasRegistradas>();

        var cliente = Controlador<DashboardController>(scope.ServiceProvider, "Cliente",
            h => ((ClaimsIdentity)h.User.Identity!).AddClaim(new Claim("ClienteId", "42")), repo);
        await cliente.GetFacturasPorPago(9);

        Assert.Equal(new object?[] { 9, 42 }, ((LlamadasRegistradas)(object)repo).Llamadas.Single().Args);
    }

    [Fact]
    public void La_vista_previa_de_la_suite_encuentra_su_pagina()
    {
        using var scope = Programa.CreateScope();
        // Built without the helper so the route data can carry controller and action names for
        // view lookup.
        var c = ActivatorUtilities.CreateInstance<SuitePreviewController>(scope.ServiceProvider);
        var http = new DefaultHttpContext { RequestServices = scope.ServiceProvider };
        var contexto = new ActionContext(http, new Microsoft.AspNetCore.Routing.RouteData(
            new Microsoft.AspNetCore.Routing.RouteValueDictionary { ["controller"] = "SuitePreview", ["action"] = "Preview" }),
            new Microsoft.AspNetCore.Mvc.Controllers.ControllerActionDescriptor());
        c.ControllerContext = new ControllerContext(contexto);

        var r = Assert.IsType<ViewResult>(c.Preview());

        Assert.Equal("ECP", c.ViewBag.SuiteApp);
        // When the result leaves ViewName null, the view looked up is the action's name, Preview.
        Assert.True(scope.ServiceProvider.GetRequiredService<IRazorViewEngine>().FindView(contexto, r.ViewName ?? "Preview", isMainPage: true).Success);
    }

    [Fact]
    public async Task Las_preferencias_de_notificacion_se_guardan_siempre_a_nombre_de_quien_llama()
    {
        using var scope = Programa.CreateScope();
        var servicio = System.Reflection.DispatchProxy.Create<INotificacionesService, LlamadasRegistradas>();
        var c = Controlador<NotificacionesController>(scope.ServiceProvider, "Vendedor", null, servicio);

        // The DTO names another user, but the service receives ana, the signed-in caller.
        await c.GuardarPref(new EnlaceComercialPro.Modulos.Plataforma.Modelos.NotificacionPreferenciaDto { Usuario = "otro" });

        var guardada = (EnlaceComercialPro.Modulos.Plataforma.Modelos.NotificacionPreferenciaDto)((LlamadasRegistradas)(object)servicio).Llamadas.Single().Args[0]!;
        Assert.Equal("ana", guardada.Usuario);
    }
}
