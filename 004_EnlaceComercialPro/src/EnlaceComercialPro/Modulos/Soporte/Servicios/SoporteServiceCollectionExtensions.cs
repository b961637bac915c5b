/*
 * Wires the support module into the dependency injection container. It adds a Razor view location
 * expander so the module's views are found, and registers repositories and services as scoped,
 * with one instance per request scope. Background workers are registered as hosted services, which
 * the host starts at launch and keeps running for the app's whole lifetime. It must run during
 * startup, before the service provider is built; calling it twice would add the view expander a
 * second time.
 */
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Alertas;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Renovaciones;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.EmailToTicket;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PortalCliente;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Routing;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketChat;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class SoporteServiceCollectionExtensions {
    public static IServiceCollection AddSoporteModule(this IServiceCollection services) {
        // Configure defers this lambda until the Razor options are first resolved. Add appends, so
        // expanders registered earlier run first, and this one receives their locations and puts
        // the module folder ahead of them.
        services.Configure<RazorViewEngineOptions>(opt => opt.ViewLocationExpanders.Add(new SoporteViewLocationExpander()));

        // Each interface is registered once here. A second AddScoped for the same interface would
        // make the later type win for single resolution, while both types would appear when an
        // IEnumerable of that interface is resolved.
        services.AddScoped<IHelpDeskRepository, HelpDeskRepository>();
        services.AddScoped<ITicketRoutingService, TicketRoutingService>();
        services.AddScoped<ISlaPorClienteService, SlaPorClienteService>();
        services.AddScoped<ISlaCalendarioService, SlaCalendarioService>();
        services.AddScoped<ICatalogosService, CatalogosService>();
        services.AddScoped<IHelpDeskCatalogosAdminService, HelpDeskCatalogosAdminService>();
        services.AddScoped<ICsatService, CsatService>();
        services.AddScoped<IAdjuntosService, AdjuntosService>();
        services.AddScoped<IVinculosService, VinculosService>();
        services.AddScoped<ITiempoService, TiempoService>();
        services.AddScoped<IPolizaLicenciaService, PolizaLicenciaService>();
        services.AddScoped<IHelpDeskMailService, HelpDeskMailService>();
        services.AddScoped<ITicketChatService, TicketChatService>();
        services.AddScoped<ITicketAccionesAutomatizacionService, TicketAccionesAutomatizacionService>();
        services.AddScoped<ICobroDirectoService, CobroDirectoService>();
        services.AddScoped<ITicketEstadoEffects, TicketEstadoEffects>();
        services.AddScoped<IPlantillaCorreoService, PlantillaCorreoService>();
        // Hosted services are singletons that the host starts in registration order. They cannot
        // take the scoped services above through their constructors and must create a scope to use
        // them, since the container rejects scoped dependencies in singletons when scope
        // validation is on.
        services.AddHostedService<EscalacionAutomaticaService>();
        services.AddHostedService<AutoCierreCsatService>();
        services.AddScoped<IHelpDeskExtrasService, HelpDeskExtrasService>();
        services.AddScoped<IHelpDeskResumenService, HelpDeskResumenService>();
        services.AddScoped<IHelpDeskIaService, HelpDeskIaService>();
        services.AddScoped<IPortalClienteTicketsService, PortalClienteTicketsService>();
        services.AddScoped<ICsatTriggerService, CsatTriggerService>();
        services.AddHostedService<EmailToTicketService>();

        services.AddScoped<IPolizasRepository, PolizasRepository>();
        services.AddScoped<IPolizasAvanzadoService, PolizasAvanzadoService>();
        services.AddScoped<IPolizasCatalogoService, PolizasCatalogoService>();
        services.AddScoped<IPolizaPdfService, PolizaPdfService>();

        services.AddScoped<ILicenciasRepository, LicenciasRepository>();
        services.AddScoped<ILicenciasAvanzadoService, LicenciasAvanzadoService>();

        // The contract and license alert and expiry workers are registered after their
        // repositories. The order only affects startup sequence, because the container resolves
        // dependencies regardless of registration order.
        services.AddHostedService<PolizasAlertService>();
        services.AddHostedService<LicenciasAlertService>();
        services.AddHostedService<ExpiracionEstatusService>();

        services.AddScoped<IRenovacionesService, RenovacionesService>();
        services.AddHostedService<RenovacionesWorker>();
        services.AddHostedService<RenovacionesAlertService>();

        services.AddScoped<ISoporteConfiguracionService, SoporteConfiguracionService>();

        services.AddScoped<ISoporteConsultasService, SoporteConsultasService>();
        services.AddScoped<IKbService, KbService>();

        // Returning the same collection lets startup chain further Add calls.
        return services;
    }
}
