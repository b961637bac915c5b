/*
 * The start sequence Program.cs calls, step by step. Each step joins the code that already does
 * it: HostPortal (web root, Kestrel, host), SeguridadPortalRegistro (authentication, authorization,
 * rate limits), RegistroMvcPortal (MVC), ArranquePortal (database probe or setup mode), the
 * Map*Endpoints extensions and the pipeline middleware with the ReglasCanalizacion rules.
 */
using EnlaceComercialPro.Middleware;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using CrmSrv = EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Modulos.Marketing.Servicios;
using SynoBex.Modulos.Finanzas.Servicios;
using EnlaceComercialPro.Modulos.Plataforma;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services.Movil;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.AspNetCore.HttpOverrides;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.AspNetCore.StaticFiles;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Static start steps for Program.cs. Apart from the two delegates below, it keeps no state. The
/// empty methods do nothing when called; their summaries name where that work is done instead.
/// </summary>
public static class Arranque
{
    /// <summary>
    /// Set by UsarAlCambiarConexion. The setup endpoint in MapearApi reads this field each time a
    /// setup request runs, not when the endpoint is mapped. So it can be set before or after
    /// MapearApi, as long as it is set before the first setup request arrives.
    /// </summary>
    private static Func<string, Task>? _alCambiarConexion;
    /// <summary>
    /// Static, so one resolver is shared by the whole process, and each call to
    /// UsarResolverConexion replaces the previous one.
    /// </summary>
    private static Func<string, string?>? _resolverConexion;

    /// <summary>Carpeta del ejecutable (lo que devuelve ArranquePrevio.Preparar).</summary>
    public static string ResolverRaizContenido(string[] args) => AppContext.BaseDirectory;

    /// <summary>
    /// Returns raiz unchanged. Its only effect is preparing the web root on the builder, which must
    /// happen before the builder is built.
    /// </summary>
    public static string PrepararDirectorioDatos(WebApplicationBuilder builder, string raiz)
    {
        HostPortal.PrepararRaizWeb(builder);
        return raiz;
    }

    /// <summary>El registro a archivo (FileLoggerProvider) lo agrega HostPortal.ConfigurarServidorWeb.</summary>
    public static void AgregarRegistro(IServiceCollection services) { }

    public static void AgregarConfiguracion(IServiceCollection services, IConfiguration cfg)
    {
        // Stored in a static, so every reader of BaseMaestra.Config sees the configuration passed
        // by the last call to this method.
        EnlaceComercialPro.Services.Maestra.BaseMaestra.Config = cfg;
        // Sets Dapper's process-wide default timeout, which applies to every Dapper command that
        // doesn't set its own timeout.
        Dapper.SqlMapper.Settings.CommandTimeout = ReglasArranquePrevio.SegundosConsultaSql;
    }

    /// <summary>Kestrel, limite de subida y llaves: HostPortal.ConfigurarServidorWeb; devuelve el puerto.</summary>
    public static int ConfigurarPuerto(WebApplicationBuilder builder, string directorioDatos)
        => HostPortal.ConfigurarServidorWeb(builder, builder.Configuration["PuertoEscucha:Url"] ?? ReglasHostPortal.UrlHttpPorDefecto);

    /// <summary>FormOptions ya quedan en ConfigurarServidorWeb; aqui los encabezados reenviados los fija ConfigurarHost.</summary>
    public static void AgregarOpciones(IServiceCollection services) { }

    /// <summary>Las llaves de Data Protection las persiste HostPortal.ConfigurarServidorWeb en esta ruta.</summary>
    public static void AgregarProteccionDatos(IServiceCollection services, string rutaClaves) { }

    /// <summary>
    /// The env argument is not used, so every environment gets the same folder under the common
    /// application data directory.
    /// </summary>
    public static string RutaClaves(IWebHostEnvironment env)
        => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            EnlaceConstantes.CarpetaRaiz, EnlaceConstantes.CarpetaWeb);

    public static void AgregarServiciosWeb(IServiceCollection services)
    {
        // MVC is registered before Razor Pages and before the rate limits, all into the same
        // collection.
        RegistroMvcPortal.AgregarMvc(services, null!);
        services.AddRazorPages();
        // HttpContext.Session (ContraRecibo, ProductosSDK) keeps its values in memory.
        services.AddDistributedMemoryCache().AddSession();
        // Only registers the rate-limit services; the pipeline is built later in
        // ConfigurarPipeline.
        SeguridadPortalRegistro.AgregarLimitesPeticiones(services);
    }

    /// <summary>
    /// Reads ASPNETCORE_ENVIRONMENT directly rather than the builder's environment. "development"
    /// in any case gives true; an unset variable or any other value gives false.
    /// </summary>
    public static void AgregarAutenticacion(IServiceCollection services)
        => SeguridadPortalRegistro.AgregarAutenticacion(services,
            string.Equals(Environment.GetEnvironmentVariable("ASPNETCORE_ENVIRONMENT"), "Development", StringComparison.OrdinalIgnoreCase));

    public static void AgregarAutorizacion(IServiceCollection services)
        => SeguridadPortalRegistro.AgregarAutorizacion(services);

    /// <summary>El antiforgery lo registra SeguridadPortalRegistro.AgregarAutenticacion.</summary>
    public static void AgregarAntiforgery(IServiceCollection services) { }

    public static void AgregarClientesHttp(IServiceCollection services) => services.AddHttpClient();

    public static void AgregarCache(IServiceCollection services) => services.AddMemoryCache();

    // The next steps are registrations of AddPlataformaNucleo / AddPlataformaModule and the modules'
    // Add*Module (database, mail, calendar, PDF, templates, automation, sanitizing filters): each is
    // joined here when its code enters the build.
    public static void AgregarPersistencia(IServiceCollection services)
    {
        // Scoped, so each request or scope gets its own accessor. The bridge factory below is one
        // instance shared by all of them.
        services.AddScoped<IConnectionStringAccessor, ConnectionStringAccessor>();
        services.AddSingleton<BridgeHttpClientFactory>();
    }
    public static void AgregarCorreo(IServiceCollection services)
    {
        services.AddScoped<SmtpEmailService>();
    }
    public static void AgregarCalendario(IServiceCollection services)
    {
        services.AddScoped<IGoogleCalendarService, GoogleCalendarService>();
    }
    public static void AgregarDocumentos(IServiceCollection services)
    {
        services.AddSingleton<IHtmlToPdf, HtmlToPdfService>();
        services.AddSingleton<ILogoAssetService, LogoAssetService>();
    }

    public static void AgregarPlantillas(IServiceCollection services)
    {
        services.AddScoped<IPlantillaDocService, PlantillaDocService>();
        services.AddScoped<IContraReciboTemplateService, ContraReciboTemplateService>();
    }
    public static void AgregarAutomatizacion(IServiceCollection services) { }
    public static void AgregarSanitizacion(IServiceCollection services) { }

    /// <summary>Lo que el arranque usa del nucleo de Plataforma (mismas lineas que AddPlataformaNucleo).</summary>
    public static void AgregarModulosPlataforma(IServiceCollection services)
    {
        // Platform module first, then its core. If both register the same service type, a single
        // resolve returns the one registered later.
        services.AddPlataformaModule();
        services.AddPlataformaNucleo();
        // Configure callbacks accumulate, so this expander and Personal's expander (added in
        // AgregarModulosComerciales) both end up in the list, in the order the callbacks run.
        services.Configure<Microsoft.AspNetCore.Mvc.Razor.RazorViewEngineOptions>(o => o.ViewLocationExpanders.Add(new PlataformaViewLocationExpander()));
        services.AddScoped<IDashboardService, DashboardService>();
        services.AddHttpClient<EmbeddingService>();
    }

    /// <summary>AddCrmModule, AddVentasModule, ... : one line per module as it enters the build.</summary>
    public static void AgregarModulosComerciales(IServiceCollection services)
    {
        // Order matters only where two modules register the same service type: a single
        // GetRequiredService returns the registration added last.
        services.AddIntegracionesModule();
        EnlaceComercialPro.Modulos.Nomina.Servicios.NominaServiceCollectionExtensions.AddNominaModule(services);
        services.AddFacturacionModule();
        services.AddFinanzasModule();
        services.AddInventariosModule();
        services.AddTmsModule();
        services.AddVentasModule();
        // Typed client: each resolved WhatsAppService receives an HttpClient created by the client
        // factory.
        services.AddHttpClient<IWhatsAppService, WhatsAppService>();
        services.AddMarketingModule();
        EnlaceComercialPro.Services.ComercialPremium.ComercialPremiumServiceCollectionExtensions.AddComercialPremiumModule(services);
        EnlaceComercialPro.Services.ComercialStarPro.ComercialStarProServiceCollectionExtensions.AddComercialStarProModule(services);
        SynoBex.Modulos.Contabilidad.ContabilidadServiceCollectionExtensions.AddContabilidadModule(services);
        EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaServiceCollectionExtensions.AddAsistenciaModule(services);
        // CRM policies are added before the CRM module that relies on them.
        services.AddCrmPolicies();
        CrmSrv.CrmServiceCollectionExtensions.AddCrmModule(services);
        services.AddHttpClient<IWhatsAppAIService, WhatsAppAIService>();
        services.AddComprasModule();
        EnlaceComercialPro.Modulos.Personal.Servicios.PersonalServiceCollectionExtensions.AddPersonalModule(services);
        services.Configure<Microsoft.AspNetCore.Mvc.Razor.RazorViewEngineOptions>(o => o.ViewLocationExpanders.Add(new EnlaceComercialPro.Modulos.Personal.Servicios.PersonalViewLocationExpander()));
        EnlaceComercialPro.Modulos.Soporte.Servicios.SoporteServiceCollectionExtensions.AddSoporteModule(services);
    }

    public static void AgregarTareasSegundoPlano(IServiceCollection services)
    {
        // A singleton, so every hosted service and request that resolves it shares one instance.
        services.AddSingleton<ActualizacionesEstado>();
        services.AddHostedService<LicenseBackgroundService>();
        services.AddHostedService<ScheduledBackupService>();
        // Bridge, SDK service and installer checks drive Windows services and Windows installers.
        if (OperatingSystem.IsWindows())
        {
            services.AddHostedService<BridgeHealthMonitor>();
            services.AddHostedService<SurveyStartupEnsureService>();
            services.AddHostedService<ServicioActualizacion>();
        }
    }

    /// <summary>The migrators are static (EcpSchemaInstaller, MigradorEmpresas): ArranquePortal runs them.</summary>
    public static void AgregarMigraciones(IServiceCollection services) { }

    /// <summary>GlobalExceptionFilter comes with RegistroMvcPortal; GlobalExceptionLoggingMiddleware with the pipeline.</summary>
    public static void AgregarDiagnostico(IServiceCollection services) { }

    public static void ConfigurarHost(WebApplicationBuilder builder)
        => HostPortal.ConfigurarHost(builder, builder.Environment.ContentRootPath);

    /// <summary>Guarda el resolvedor de conexiones comerciales por cadena.</summary>
    public static void UsarResolverConexion(Func<string, string?> resolver) => _resolverConexion = resolver;

    /// <summary>Resuelve ahora los servicios del arranque, para fallar antes de escuchar.</summary>
    public static void ValidarServicios(IServiceProvider sp)
    {
        // A scope lets scoped services be resolved without touching the root provider. Disposing
        // the scope disposes whatever was created. A missing registration or dependency throws
        // here, before the app starts listening.
        using var scope = sp.CreateScope();
        scope.ServiceProvider.GetRequiredService<ILicenseService>();
        scope.ServiceProvider.GetRequiredService<SistemaEstadoServicio>();
    }

    public static async Task InicializarAsync(WebApplication app, AppStateService appState)
    {
        // The database probe or switch to setup mode is awaited in full before the CRM start step
        // runs against app.Services.
        await ArranquePortal.ArrancarAsync(app, appState);
        ArranqueCrm.Ejecutar(app.Services);
    }

    public static void ConfigurarPipeline(WebApplication app, int puerto, AppStateService appState)
    {
        // Registered first so it wraps every middleware added after it.
        app.UseMiddleware<GlobalExceptionLoggingMiddleware>();
        Despacho.UsarMiddlewareCanalizacion(app, 0);
        // Inline middleware. It rejects public callers, sets per-request security headers and
        // applies the setup and license redirects before anything else runs.
        app.Use(async (context, next) =>
        {
            var ip = context.Connection.RemoteIpAddress;
            // A null remote address passes this check; only a known address outside private and
            // loopback ranges gets a 403.
            if (ip != null && !ReglasCanalizacion.EsRedPrivadaOLoopback(ip))
            {
                context.Response.StatusCode = StatusCodes.Status403Forbidden;
                await context.Response.WriteAsync(ReglasCanalizacion.MensajeRedPublica);
                return;
            }
            // 16 random bytes encode to a 24-character base64 nonce. A new one is made for each
            // request and shared through HttpContext.Items with code that reads that key.
            var nonce = Convert.ToBase64String(System.Security.Cryptography.RandomNumberGenerator.GetBytes(16));
            context.Items[EnlaceComercialPro.CspNonceMiddleware.Key] = nonce;
            var ruta = context.Request.Path.Value ?? "";
            var h = context.Response.Headers;
            // The enforced policy upgrades requests to HTTPS: over plain HTTP it is only reported.
            if (context.Request.IsHttps) h["Content-Security-Policy"] = ReglasCanalizacion.Csp(nonce, ReglasCanalizacion.EsHtmlEstatica(ruta));
            else h["Content-Security-Policy-Report-Only"] = ReglasCanalizacion.CspReportOnly(nonce, ReglasCanalizacion.EsHtmlEstatica(ruta));
            h["Permissions-Policy"] = ReglasCanalizacion.PermissionsPolicy(ruta);
            h["Reporting-Endpoints"] = ReglasCanalizacion.ReportingEndpoints;
            if (context.Request.IsHttps) h["Strict-Transport-Security"] = ReglasCanalizacion.Hsts;

            // Passes the current setup and license flags on every request. A non-null result ends
            // the request with a redirect, and no later middleware runs.
            var destino = Despacho.RedireccionOMensajeBaja(ruta, appState.IsSetupMode, appState.IsLicenseInvalid, 1);
            if (destino != null)
            {
                context.Response.Redirect(destino);
                return;
            }
            await next();
        });
        app.UseMiddleware<MismoOrigenMiddleware>();
        Despacho.UsarMiddlewareCanalizacion(app, 1);
        // Static files sit before steps 2 to 7, the tenant confinement and the session. A file
        // that is found is served without passing through those later middlewares.
        Despacho.UsarArchivosEstaticos(app, new StaticFileOptions
        {
            OnPrepareResponse = ctx =>
            {
                // The cache value depends on whether the query has a "v" key and on the file name.
                // When it is null, no Cache-Control header is added.
                var cache = Despacho.TextoDeBanderaYTexto(ctx.Context.Request.Query.ContainsKey("v"), ctx.File.Name, 0);
                if (cache != null) Despacho.AgregarCabecera(ctx.Context.Response.Headers, "Cache-Control", cache, 0);
            }
        }, 0);
        Despacho.UsarWebSockets(app, new WebSocketOptions(), 0);
        // Runs steps 2, 3, 4, 5 and 6, in that order.
        for (var paso = 2; paso <= 6; paso++) Despacho.UsarMiddlewareCanalizacion(app, paso);
        app.Use((contexto, siguiente) => Despacho.AplicarConfinamientoEmpresa(contexto, siguiente, 0));
        Despacho.UsarMiddlewareCanalizacion(app, 7);
        // Session is added late, so only the middleware after it and the endpoints can use
        // HttpContext.Session.
        app.UseSession();
        Despacho.UsarNominaMantenimiento(app, 0);
    }

    /// <summary>
    /// Only the delegate is stored; the app argument is not used. A later call replaces the earlier
    /// delegate.
    /// </summary>
    public static void UsarAlCambiarConexion(WebApplication app, Func<string, Task> alCambiar) => _alCambiarConexion = alCambiar;

    /// <summary>
    /// The same call the setup endpoint makes when no change handler is set.
    /// </summary>
    public static Task ReiniciarConexionAsync(WebApplication app, AppStateService appState, string cadena)
        => ArranquePortal.InicializarConBaseDatosAsync(app, appState, cadena);

    public static void MapearPaginas(WebApplication app)
    {
        app.MapControllers();
        app.MapRazorPages();
    }

    public static void MapearApi(WebApplication app)
    {
        // Resolved once from the root provider and captured by the setup lambda. This works
        // because AppStateService is used as a singleton.
        var appState = app.Services.GetRequiredService<AppStateService>();
        app.MapSistemaEndpoints();
        app.MapLicenciaEndpoints();
        // When no change handler is set, the new connection string goes straight to the database
        // start-up, the same path ReiniciarConexionAsync takes.
        app.MapSetupEndpoints(cs => _alCambiarConexion != null ? _alCambiarConexion(cs) : ArranquePortal.InicializarConBaseDatosAsync(app, appState, cs));
        app.MapEscritorioRemotoEndpoints();
    }

    /// <summary>No SignalR hub exists in the code.</summary>
    public static void MapearHubs(WebApplication app) { }

    /// <summary>wwwroot (with Mantenimiento's brand files) is served by the pipeline's static files; /ca-install.cer by CertController.</summary>
    public static void MapearArchivos(WebApplication app) { }

    /// <summary>
    /// The color is reset after writing, so later console output uses the default color.
    /// </summary>
    public static void AnunciarInicio()
    {
        Console.ForegroundColor = ConsoleColor.Green;
        Console.WriteLine("[ARRANQUE] Portal escuchando.");
        Console.ResetColor();
    }
}
