/*
 * Wires the CRM module into the host's dependency injection container through one extension method
 * that startup code calls on its IServiceCollection. Most services are scoped, so each web request
 * gets its own instances. The database context, token service, scoring queue and webhook guard
 * value are singletons shared by the whole process. Background workers are added as hosted
 * services, which the host starts once the container is built. Razor gets an extra view location
 * expander, and MVC gets two global action filters that run on every action.
 */
#pragma warning disable
using EnlaceComercialPro.Services.Crm;
using System.Collections.Generic;
using System.Linq;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

public static class CrmServiceCollectionExtensions
{
    /// <summary>
    /// Only adds registrations and resolves nothing. Interface mappings can appear in any order,
    /// but both filter types must be registered before the first request so that MVC can resolve
    /// them.
    /// </summary>
    public static IServiceCollection AddCrmModule(this IServiceCollection services)
    {
        // Conexión SQL propia del CRM.
        services.AddSingleton<ICrmDbContext, CrmDbContext>();

        // Las vistas de los controladores del módulo CRM se buscan primero en
        // Views/Crm/ y después en las ubicaciones habituales.
        services.Configure<RazorViewEngineOptions>(opt =>
            opt.ViewLocationExpanders.Add(new CrmViewLocationExpander()));

        // Seguridad transversal del módulo CRM: firma de tokens, sanitización de
        // entrada y auditoría automática.
        services.AddSingleton<Auth.ISignedTokenService, Auth.SignedTokenService>();
        // Both filters are scoped services because AddService below resolves them from each
        // request's scope. Without these two registrations, the first action executed would fail
        // when MVC tries to resolve them.
        services.AddScoped<Auth.SanitizeInputActionFilter>();
        services.AddScoped<Auth.AuditActionFilter>();
        services.Configure<MvcOptions>(o =>
        {
            // Both filters are global and keep the default order, so they run in the order added:
            // sanitization first, then auditing, for every action in the application.
            o.Filters.AddService<Auth.SanitizeInputActionFilter>();
            o.Filters.AddService<Auth.AuditActionFilter>();
        });

        // Pipeline: repositorio, scoring, enrutamiento y pronóstico.
        services.AddScoped<Pipeline.IPipelineRepository, Pipeline.PipelineRepository>();
        services.AddScoped<Pipeline.ILeadScoringService, Pipeline.LeadScoringService>();
        services.AddScoped<Pipeline.ILeadRoutingService, Pipeline.LeadRoutingService>();
        // Recálculo de score: la cola se registra singleton para compartirla entre peticiones.
        services.AddSingleton<Pipeline.LeadScoringRecalculoCola>();
        // Hosted services run for the lifetime of the host. The host starts them after the
        // container is built, in the order they are registered here.
        services.AddHostedService<Pipeline.LeadScoringNightlyService>();
        services.AddScoped<Pipeline.IForecastService, Pipeline.ForecastService>();
        // Pipeline avanzado.
        services.AddScoped<Pipeline.IPipelineAvanzadoService, Pipeline.PipelineAvanzadoService>();
        // Vinculación de prospecto con cliente.
        services.AddScoped<Pipeline.IVinculacionClienteService, Pipeline.VinculacionClienteService>();
        // IA del pipeline.
        services.AddScoped<Pipeline.IPipelineIaService, Pipeline.PipelineIaService>();
        // Deduplicación de prospectos.
        services.AddScoped<Dedup.IProspectoDedupService, Dedup.ProspectoDedupService>();

        // Recepción de prospectos, clientes LORLEREL y resolvedor de prospectos.
        services.AddScoped<Pipeline.ILeadIntakeService, Pipeline.LeadIntakeService>();
        services.AddScoped<ClientesLorlerel.IClientesLorlerelService, ClientesLorlerel.ClientesLorlerelService>();
        services.AddScoped<Pipeline.IProspectoResolverService, Pipeline.ProspectoResolverService>();

        // Autenticación por API Key de la API de integración.
        services.AddScoped<Api.IApiKeyService, Api.ApiKeyService>();
        // The filter is registered but not added to the global filters. It runs only where a
        // controller or action applies it explicitly by type.
        services.AddScoped<Api.ApiKeyAuthFilter>();

        // Webhooks salientes: el cliente HTTP no usa proxy, no sigue redirects y
        // conecta a través de WebhookSsrfGuard.
        services.AddSingleton(Webhooks.WebhookSsrfGuard.Probe);
        // The client is named by nameof, so its name is the string "WebhooksService". Only factory
        // requests for that exact name get this handler, and any other name gets a default client.
        // With no proxy, every connection goes straight to the target host, so the ConnectCallback
        // sees the real destination. Each new socket the handler opens goes through
        // GuardedConnect. Because AllowAutoRedirect is off, a 3xx response is returned to the
        // caller instead of being followed. The lambda runs again each time the factory rotates
        // its pooled handler.
        services.AddHttpClient(nameof(Webhooks.WebhooksService)).ConfigurePrimaryHttpMessageHandler(() =>
            new System.Net.Http.SocketsHttpHandler
            {
                AllowAutoRedirect = false,
                UseProxy = false,
                ConnectCallback = Webhooks.WebhookSsrfGuard.GuardedConnect,
            });
        services.AddScoped<Webhooks.IWebhooksService, Webhooks.WebhooksService>();
        services.AddHostedService<Webhooks.WebhookDispatcherService>();

        // Panel de conversaciones WhatsApp.
        services.AddScoped<WhatsAppChat.IWhatsAppChatService, WhatsAppChat.WhatsAppChatService>();
        // Motor de plantillas de WhatsApp.
        services.AddScoped<WhatsAppChat.IWhatsAppPlantillasService, WhatsAppChat.WhatsAppPlantillasService>();
        // The service is registered as its concrete class with no interface, so consumers must
        // request WhatsAppWebhookServicio itself.
        services.AddScoped<WhatsAppWebhook.WhatsAppWebhookServicio>();
        // Captura automática de prospectos desde WhatsApp.
        services.AddScoped<IWhatsAppLeadCaptureService, WhatsAppLeadCaptureService>();
        // Motor de automatización.
        services.AddScoped<Automatizacion.IAutomationEngineService, Automatizacion.AutomationEngineService>();
        // Empresas: repositorio, vista 360, datos fiscales y sincronización.
        services.AddScoped<Empresas.IEmpresasRepository, Empresas.EmpresasRepository>();
        services.AddScoped<Empresas.IEmpresas360Service, Empresas.Empresas360Service>();
        services.AddScoped<Empresas.IEmpresaFiscalService, Empresas.EmpresaFiscalService>();
        services.AddScoped<Empresas.IEmpresasSyncService, Empresas.EmpresasSyncService>();
        // Resolvedor de empresa y backfiller del vínculo de empresa.
        services.AddScoped<Empresas.IEmpresaResolver, Empresas.EmpresaResolver>();
        services.AddScoped<Empresas.IEmpresaLinkBackfiller, Empresas.EmpresaLinkBackfiller>();

        // Cotizaciones y contratos nativos.
        services.AddScoped<Cotizaciones.ICotizacionesRepository, Cotizaciones.CotizacionesRepository>();
        services.AddScoped<Cotizaciones.ICotizacionesAvanzadoService, Cotizaciones.CotizacionesAvanzadoService>();
        services.AddScoped<Cotizaciones.ICotizacionPdfService, Cotizaciones.CotizacionPdfService>();
        services.AddScoped<Cotizaciones.ICotizacionPedidoService, Cotizaciones.CotizacionPedidoService>();
        services.AddScoped<Contratos.IContratosService, Contratos.ContratosService>();
        services.AddScoped<Contratos.IContratoPdfService, Contratos.ContratoPdfService>();
        services.AddScoped<Contratos.IContratoFirmaService, Contratos.ContratoFirmaService>();
        services.AddHostedService<Contratos.VencimientosCrmService>();

        // Booking público de citas: disponibilidad, notificaciones y recordatorios.
        services.AddScoped<Booking.IBookingRepository, Booking.BookingRepository>();
        services.AddScoped<Booking.IBookingDisponibilidadService, Booking.BookingDisponibilidadService>();
        services.AddScoped<Booking.IBookingNotificacionesService, Booking.BookingNotificacionesService>();
        services.AddHostedService<Booking.BookingReminderService>();

        // Avisos automáticos de actividades.
        services.AddHostedService<Actividades.ActividadesAvisoService>();

        // Configuración del CRM.
        services.AddScoped<Configuracion.IConfiguracionCrmService, Configuracion.ConfiguracionCrmService>();
        services.AddScoped<Configuracion.ICrmConfigService, Configuracion.CrmConfigService>();

        services.AddScoped<Contactos.IContactosService, Contactos.ContactosService>();

        // Actividades y calendario comercial.
        services.AddScoped<Actividades.IActividadesService, Actividades.ActividadesService>();
        services.AddScoped<Calendario.ICalendarioService, Calendario.CalendarioService>();

        // Dashboard ejecutivo.
        services.AddScoped<Dashboard.IDashboardCrmService, Dashboard.DashboardCrmService>();

        // Panorama comercial.
        services.AddScoped<Panorama.IPanoramaCrmService, Panorama.PanoramaCrmService>();

        // Búsqueda global.
        services.AddScoped<Busqueda.IBusquedaGlobalService, Busqueda.BusquedaGlobalService>();

        // Reportes, reportes avanzados y snapshots diarios.
        services.AddScoped<Reportes.IReportesCrmService, Reportes.ReportesCrmService>();
        services.AddScoped<Reportes.IReportesAvanzadosService, Reportes.ReportesAvanzadosService>();
        services.AddHostedService<Reportes.SnapshotsDiariosService>();

        // Outbox transversal con su despachador.
        services.AddScoped<Outbox.IOutboxService, Outbox.OutboxService>();
        services.AddHostedService<Outbox.OutboxDispatcherService>();

        // Cadencias: administración y procesamiento.
        services.AddScoped<Cadencias.ICadenciaAdminService, Cadencias.CadenciasService>();
        services.AddHostedService<Cadencias.CadenciaProcessorService>();

        // Returns the same collection so that startup code can chain further registrations.
        return services;
    }
}
