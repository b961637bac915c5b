using EnlaceComercialPro.Services.Crm.Actividades;
using EnlaceComercialPro.Services.Crm.Alertas;
using EnlaceComercialPro.Services.Crm.Auth;
using EnlaceComercialPro.Services.Crm.Automatizacion;
using EnlaceComercialPro.Services.Crm.Booking;
using EnlaceComercialPro.Services.Crm.Busqueda;
using EnlaceComercialPro.Services.Crm.Calendario;
using EnlaceComercialPro.Services.Crm.Configuracion;
using EnlaceComercialPro.Services.Crm.Contactos;
using EnlaceComercialPro.Services.Crm.Contratos;
using EnlaceComercialPro.Services.Crm.Cotizaciones;
using EnlaceComercialPro.Services.Crm.Dashboard;
using EnlaceComercialPro.Services.Crm.Empresas;
using EnlaceComercialPro.Services.Crm.HelpDesk;
using EnlaceComercialPro.Services.Crm.HelpDesk.Adjuntos;
using EnlaceComercialPro.Services.Crm.HelpDesk.Catalogos;
using EnlaceComercialPro.Services.Crm.HelpDesk.ClientesLorlerel;
using EnlaceComercialPro.Services.Crm.HelpDesk.Csat;
using EnlaceComercialPro.Services.Crm.HelpDesk.Ia;
using EnlaceComercialPro.Services.Crm.HelpDesk.Notificaciones;
using EnlaceComercialPro.Services.Crm.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Services.Crm.HelpDesk.Resumen;
using EnlaceComercialPro.Services.Crm.HelpDesk.Sla;
using EnlaceComercialPro.Services.Crm.HelpDesk.Tiempo;
using EnlaceComercialPro.Services.Crm.HelpDesk.Vinculos;
using EnlaceComercialPro.Services.Crm.Kb;
using EnlaceComercialPro.Services.Crm.Licencias;
using EnlaceComercialPro.Services.Crm.Notificaciones;
using EnlaceComercialPro.Services.Crm.Outbox;
using EnlaceComercialPro.Services.Crm.Pipeline;
using EnlaceComercialPro.Services.Crm.Polizas;
using EnlaceComercialPro.Services.Crm.Reportes;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Extensions.DependencyInjection;
using System.Collections.Generic;
using System.Linq;

namespace EnlaceComercialPro.Services.Crm
{
    /// <summary>
    /// Call this once at startup; a second call adds another view expander and duplicate scoped
    /// registrations.
    /// </summary>
    public static class CrmServiceCollectionExtensions
    {
        /// <summary>
        /// Registra los servicios del módulo CRM (HelpDesk: tickets/incidencias inbound).
        /// </summary>
        public static IServiceCollection AddCrmModule(this IServiceCollection services)
        {
            // A singleton, so one instance is shared by every request and by the background
            // services for the application's lifetime. It has to tolerate concurrent use.
            services.AddSingleton<ICrmDbContext, CrmDbContext>();

            // Mapear vistas CRM sin prefijo en carpeta /Views/Crm/ y también /Views/Crm/Shared
            services.Configure<RazorViewEngineOptions>(opt =>
            {
                // Appended to the engine's expanders. It puts the CRM folders ahead of whatever
                // locations it receives.
                opt.ViewLocationExpanders.Add(new CrmViewLocationExpander());
            });

            // Scoped means one instance per request, or per scope that a background service
            // creates.
            services.AddScoped<IHelpDeskRepository, HelpDeskRepository>();
            services.AddScoped<ISlaPorClienteService, SlaPorClienteService>();
            services.AddScoped<ICatalogosService, CatalogosService>();
            services.AddScoped<ICsatService, CsatService>();
            services.AddScoped<IAdjuntosService, AdjuntosService>();

            // HelpDesk — Cliente 360 + Tiempo + Vínculos
            services.AddScoped<IVinculosService, VinculosService>();
            services.AddScoped<ITiempoService, TiempoService>();
            services.AddScoped<IPolizaLicenciaService, PolizaLicenciaService>();

            // HelpDesk — Notificaciones + Feature flags
            services.AddScoped<IHelpDeskMailService, HelpDeskMailService>();
            services.AddScoped<ITotp2FAService, Totp2FAService>();
            // A singleton, so it cannot take scoped services such as the repositories. With scope
            // validation on, resolving that combination throws.
            services.AddSingleton<ISignedTokenService, SignedTokenService>();
            // Filters are registered so they can be resolved from the container per request, for
            // example through ServiceFilterAttribute.
            services.AddScoped<SanitizeInputActionFilter>();
            services.AddScoped<AuditActionFilter>();
            services.AddCrmAuthorizationPolicies();

            // HelpDesk — Escalación automática por inactividad
            services.AddHostedService<EscalacionAutomaticaService>();
            // HelpDesk — Extras (mergeador + centro de control + IA preparado)
            services.AddScoped<IHelpDeskExtrasService, HelpDeskExtrasService>();

            // HelpDesk — Resumen diario para administradores
            services.AddScoped<IHelpDeskResumenService, HelpDeskResumenService>();

            // HelpDesk — IA Assistant (sugerencias de respuesta, triage, similares)
            services.AddScoped<IHelpDeskIaService, HelpDeskIaService>();

            // HelpDesk — Validación de clientes one-shot vs catálogo BriteVex
            services.AddScoped<IClientesLorlerelService, ClientesLorlerelService>();
            // Pipeline inteligente: estadísticas avanzadas
            services.AddScoped<IPipelineRepository, PipelineRepository>();
            services.AddScoped<ILeadScoringService, LeadScoringService>();
            services.AddScoped<ILeadRoutingService, LeadRoutingService>();
            services.AddScoped<IForecastService, ForecastService>();

            // Pipeline Kanban avanzado
            services.AddScoped<IPipelineAvanzadoService, PipelineAvanzadoService>();

            // Real-Time: notificaciones in-app persistentes
            services.AddScoped<INotificacionesService, NotificacionesService>();

            // Automation Engine (CRM)
            services.AddScoped<IAutomationEngineService, AutomationEngineService>();

            // Módulo Empresas 360° (corto plazo: gestión interna de clientes/prospectos)
            services.AddScoped<IEmpresasRepository, EmpresasRepository>();
            services.AddScoped<IEmpresas360Service, Empresas360Service>();
            services.AddScoped<IEmpresasSyncService, EmpresasSyncService>();

            // Cotizaciones (presupuestos versionados, aprobación, conversión a venta)
            services.AddScoped<ICotizacionesRepository, CotizacionesRepository>();
            services.AddScoped<ICotizacionesAvanzadoService, CotizacionesAvanzadoService>();
            services.AddScoped<ICotizacionPdfService, CotizacionPdfService>();

            // Pólizas (SLA mensual por cliente)
            services.AddScoped<IPolizasRepository, PolizasRepository>();

            // Pólizas — Módulo avanzado
            services.AddScoped<IPolizasAvanzadoService, PolizasAvanzadoService>();
            services.AddScoped<IPolizasCatalogoService, PolizasCatalogoService>();
            services.AddScoped<IPolizaPdfService, PolizaPdfService>();

            // Licencias (Contratos de soporte/uso de licencias)
            services.AddScoped<ILicenciasRepository, LicenciasRepository>();
            services.AddScoped<ILicenciasAvanzadoService, LicenciasAvanzadoService>();

            // Modelo Contrato (nuevo, multi-producto)
            services.AddScoped<IContratosRepository, ContratosRepository>();
            services.AddScoped<IContratosAvanzadoService, ContratosAvanzadoService>();
            services.AddScoped<IContratosCatalogoService, ContratosCatalogoService>();
            services.AddScoped<IContratoPdfService, ContratoPdfService>();
            services.AddScoped<IContratoCalculadoraService, ContratoCalculadoraService>();

            // HelpDesk — hook para dispatch de encuestas CSAT tras cerrar/resolver
            services.AddScoped<ICsatTriggerService, CsatTriggerService>();

            // Alertas próximas a vencer
            services.AddHostedService<PolizasAlertService>();
            // Hosted services are singletons started and stopped with the host. To use the scoped
            // services registered here they must create their own scope.
            services.AddHostedService<LicenciasAlertService>();

            // Booking — Reservas / agenda de citas
            services.AddScoped<IBookingRepository, BookingRepository>();
            services.AddScoped<IBookingDisponibilidadService, BookingDisponibilidadService>();
            services.AddScoped<IBookingNotificacionesService, BookingNotificacionesService>();
            services.AddHostedService<BookingReminderService>();

            // Configuración CRM general (email/WhatsApp/Branding)
            services.AddScoped<IConfiguracionCrmService, ConfiguracionCrmService>();

            // Cuentas y Contactos
            services.AddScoped<IContactosService, ContactosService>();

            // Actividades, Calendario, Dashboard
            services.AddScoped<IActividadesService, ActividadesService>();
            services.AddScoped<ICalendarioService, CalendarioService>();
            services.AddScoped<IDashboardCrmService, DashboardCrmService>();

            // Búsqueda global + Base de conocimiento
            services.AddScoped<IBusquedaGlobalService, BusquedaGlobalService>();
            services.AddScoped<IKbService, KbService>();

            // Reportes avanzados (tendencias, anomalías, exportación, snapshots)
            services.AddScoped<IReportesCrmService, ReportesCrmService>();
            services.AddScoped<IReportesAvanzadosService, ReportesAvanzadosService>();
            services.AddHostedService<SnapshotsDiariosService>();

            // Outbox de tareas CRM
            services.AddScoped<IOutboxService, OutboxService>();
            services.AddHostedService<OutboxDispatcherService>();

            // Returns the same collection so further registrations can be chained.
            return services;
        }
    }

    /// <summary>
    /// View Location Expander que permite renderizar vistas de controladores CRM
    /// usando nombres simples (sin prefijo) desde las carpetas /Views/Crm/ y /Views/Crm/Shared.
    /// Esto evita tocar todos los Return View("Nombre") en los controladores.
    /// </summary>
    public class CrmViewLocationExpander : IViewLocationExpander
    {
        /// <summary>
        /// Adds nothing to the view cache key. The extra locations depend only on the controller
        /// and view names, which the engine already keys on.
        /// </summary>
        public void PopulateValues(ViewLocationExpanderContext context)
        {
        }

        /// <summary>
        /// Runs for every controller, not only CRM ones, and for partials and layouts as well.
        /// </summary>
        public IEnumerable<string> ExpandViewLocations(ViewLocationExpanderContext context, IEnumerable<string> viewLocations)
        {
            // CRM folders come first, so they win over a same-named view in the default locations.
            // {1} is the controller name and {0} the view name. For controller Tickets and view
            // Index, the search is /Views/Crm/Tickets/Index.cshtml, then
            // /Views/Crm/Shared/Index.cshtml, then the default paths.
            return new[]
            {
                "/Views/Crm/{1}/{0}.cshtml",
                "/Views/Crm/Shared/{0}.cshtml"
            }.Concat(viewLocations);
        }
    }
}
