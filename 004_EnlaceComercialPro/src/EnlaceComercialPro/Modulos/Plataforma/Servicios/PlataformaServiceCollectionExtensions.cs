/*
 * Registers the platform's services with the dependency injection container through two extension
 * methods that startup code calls on its IServiceCollection. AddPlataformaModule adds the module's
 * page services, the payroll and staff database helpers and some background jobs.
 * AddPlataformaNucleo adds the shared core: request context, mail, messaging, security stores,
 * bridge and discovery singletons, the AI client and a default database connection. The lifetime
 * of each entry decides how instances are shared: singletons for the whole process, scoped
 * services once per request or scope, and the transient connection once per resolution.
 */
using System.Data;
using EnlaceComercialPro.Repositories;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.EscritorioRemoto;
using EnlaceComercialPro.Services.Maestra;
using EnlaceComercialPro.Services.Security;
using EnlaceComercialPro.Services.Seguridad;
using EnlaceComercialPro.Shield;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Registro de dependencias del módulo Plataforma.
/// </summary>
public static partial class PlataformaServiceCollectionExtensions
{
    /// <summary>
    /// Only adds descriptors, and nothing is built until the container resolves a type. The order
    /// of lines matters only for hosted services, which the host starts in the order they are
    /// registered.
    /// </summary>
    public static IServiceCollection AddPlataformaModule(this IServiceCollection services)
    {
        // One shared instance for the process. A singleton that took one of the scoped services
        // below in its constructor would keep it beyond its scope, and the container rejects that
        // when scope validation is on.
        services.AddSingleton<EnlaceComercialPro.Modulos.Plataforma.Datos.IConexionMaestra,
                              EnlaceComercialPro.Modulos.Plataforma.Datos.ConexionMaestra>();

        services.AddScoped<INotificacionesService, NotificacionesService>();
        services.AddScoped<IPushService, PushService>();
        services.AddScoped<IAccesoAppChofer, AccesoAppChofer>();

        // Servicios de la página Seguridad (gestión de usuarios + cuenta del admin)
        services.AddScoped<GestionUsuariosServicio>();
        services.AddScoped<CuentaServicio>();
        services.AddScoped<ConfiguracionServicio>();
        services.AddScoped<ConfiguracionBritevexServicio>();
        services.AddScoped<RespaldosServicio>();
        services.AddScoped<RespaldoOffsiteServicio>();
        services.AddScoped<AyudaServicio>();
        services.AddScoped<InicioServicio>();
        services.AddScoped<EstadoSdkServicio>();
        services.AddScoped<MovilAdminServicio>();
        services.AddScoped<MovilLoginServicio>();

        // Hosted services are held as singletons and started by the host, in registration order
        // across both methods.
        services.AddHostedService<NotificacionesLimpiezaService>();

        services.AddScoped<ITotp2FAService, Totp2FAService>();

        services.AddScoped<IPlantillaDocService, PlantillaDocService>();
        services.AddScoped<IContraReciboTemplateService, ContraReciboTemplateService>();

        // The payroll connection, company catalog, schema provisioner and portal are shared
        // process-wide, while INominaCompanyContext gives each scope its own instance.
        services.AddSingleton<NominaConnection>();
        services.AddSingleton<INominaEmpresaCatalog, NominaEmpresaCatalog>();
        services.AddScoped<INominaCompanyContext, NominaCompanyContext>();
        services.AddSingleton<EnlaceComercialPro.Modulos.Plataforma.Datos.NominaSchemaProvisioner>();
        services.AddSingleton<NominaBasePortal>();

        // The staff databases follow the same split: the context and the connection accessor are
        // per scope, and PersonalBases is one shared instance.
        services.AddScoped<IPersonalContext, PersonalContext>();
        services.AddSingleton<PersonalBases>();
        services.AddScoped<IPersonalConnectionAccessor, PersonalConnectionAccessor>();

        services.AddScoped<EstudioIaServicio>();

        // Estado / vencimiento de la licencia.
        services.AddScoped<LicenciaEstadoServicio>();

        services.AddScoped<SistemaEstadoServicio>();

        services.AddSingleton<ActivadorComercial>();

        services.AddScoped<CentroEmpresasServicio>();

        services.AddScoped<OAuthCorreoServicio>();

        services.AddScoped<BridgePoolAdminServicio>();

        services.AddScoped<AccesoInternetServicio>();

        services.AddScoped<AccesoRemotoServicio>();

        services.AddScoped<EscritorioRemotoServicio>();

        services.AddScoped<CambioEmpresaFisicoServicio>();

        services.AddHostedService<RelojServidorService>();

        services.AddSingleton<ActualizacionesEstado>();

        return services;
    }

    /// <summary>
    /// Registra los servicios transversales del núcleo de la plataforma.
    /// </summary>
    public static IServiceCollection AddPlataformaNucleo(
        this IServiceCollection services)
    {
        services.AddHttpContextAccessor();

        services.AddScoped<EnlaceSuite.Shared.Services.ISuiteContextProvider, EcpSuiteContextProvider>();
        services.AddScoped<ICompanyContext, CompanyContext>();
        services.AddScoped<IResourceOwnershipGuard, ResourceOwnershipGuard>();
        services.AddSingleton<CentroEmpresas>();
        services.AddHostedService<ActualizadorEmpresasService>();
        services.AddSingleton<IHtmlToPdf, HtmlToPdfService>();
        services.AddScoped<IEmisorFiscalService, EmisorFiscalService>();
        services.AddSingleton<ILogoAssetService, LogoAssetService>();
        services.AddScoped<ISystemMailRelay, SystemMailRelayService>();
        services.AddScoped<ModuleToggleService>();
        services.AddScoped<IConnectionStringAccessor, ConnectionStringAccessor>();
        services.AddScoped<IDashboardRepository, DashboardRepository>();
        services.AddScoped<IWhatsAppService, WhatsAppService>();
        services.AddScoped<IWhatsAppAIService, WhatsAppAIService>();
        services.AddScoped<IGoogleCalendarService, GoogleCalendarService>();
        services.AddSingleton<ISecurityReputationStore, AlmacenReputacionSeguridad>();
        services.AddSingleton<ICloudflareBlockService, CloudflareBlockService>();
        services.AddHostedService<CloudflareBlockCleanupService>();
        services.AddSingleton<ISessionKillService, SessionKillService>();
        services.AddSingleton<ITurnIceProvider, TurnIceProvider>();
        services.AddScoped<EnlaceStudioReportService>();
        services.AddScoped<SqlBootstrapService>();
        services.AddScoped<CloudflareHostnameStore>();

        // Runs once per scope. It reads the configured provider name, picks the concrete client
        // and wraps it, so every consumer of IAIService receives an ObservedAIService.
        services.AddScoped<IAIService>(sp =>
        {
            var proveedor = ReglasNucleoPlataforma.ProveedorIa(
                sp.GetRequiredService<IConfiguration>()["<clave-proveedor-ia>"]);

            // Gemini and Claude are chosen only when ResolverIa returns them; any other result
            // falls through to GroqService.
            IAIService servicioBase = proveedor switch
            {
                ReglasNucleoPlataforma.Ia.Gemini => ActivatorUtilities.CreateInstance<GeminiService>(sp),
                ReglasNucleoPlataforma.Ia.Claude => ActivatorUtilities.CreateInstance<ClaudeService>(sp),
                _ => ActivatorUtilities.CreateInstance<GroqService>(sp),
            };

            // ActivatorUtilities passes servicioBase to the constructor parameter of matching type
            // and fills the other parameters from the container.
            return ActivatorUtilities.CreateInstance<ObservedAIService>(sp, servicioBase);
        });

        services.AddScoped<EmbeddingService>();
        services.AddScoped<SmtpEmailService>();
        services.AddSingleton<ILicenseService, SynoBex.Services.LicenseService>();
        services.AddSingleton<AppStateService>();
        services.AddSingleton<ActiveSessionService>();
        services.AddSingleton<BridgePoolRegistry>();
        services.AddSingleton<BridgeHttpClientFactory>();
        services.AddSingleton<SqlDiscoveryService>();
        services.AddSingleton<BritevexEnumerator>();
        services.AddSingleton<BridgeServiceManager>();
        services.AddSingleton<StateFileSeeder>();
        services.AddSingleton<BridgePoolStore>();
        services.AddSingleton<SchemaCacheService>();
        services.AddSingleton<IEmpresaDiscoveryService, EmpresaDiscoveryService>();

        // Each resolution creates a new, unopened SqlConnection, which the container disposes when
        // the owning scope ends. A missing connection string becomes an empty string, so
        // resolution succeeds and the failure appears only when the connection is opened.
        services.AddTransient<IDbConnection>(sp =>
            new SqlConnection(
                sp.GetRequiredService<IConfiguration>().GetConnectionString("<cadena-conexion>") ?? ""));

        AgregarPendientes(services);

        return services;
    }

    static partial void AgregarPendientes(IServiceCollection services);
}
