/*
 * Registers the licence routes: trial sign-up, key activation, bridge refresh, and two status
 * queries. Every handler shares one AppStateService, and the activation and instrumentation
 * handlers set its IsLicenseInvalid flag from the licence result's BloqueaPortal. Sign-up and
 * activation are open at route level but check LicenciaAcceso.PuedeGestionarLicencia themselves,
 * while instrumentation and module status rely on role authorization.
 */
using System.Collections.Generic;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// ════════════════════════════════════════════════════════════════════════
/// ENDPOINTS DE LICENCIA — MÓDULO PLATAFORMA
/// ════════════════════════════════════════════════════════════════════════
/// Responsabilidad: trial signup, activación de la licencia comercial PRO,
/// instrumentación de bridges tras validar la licencia, y exposición del
/// estado de licenciamiento/módulos para el dashboard.
/// </summary>
public static class LicenciaEndpoints
{
    public static void MapLicenciaEndpoints(this WebApplication app)
    {
        // Resolved once when the routes are mapped and captured by every handler, so all requests
        // read and write this same instance.
        var appState = app.Services.GetRequiredService<AppStateService>();

        // Trial Signup Endpoint
        app.MapPost("/Empresa/Trial/Signup", async (EnlaceComercialPro.Services.TrialRegistration reg, EnlaceComercialPro.Services.ILicenseService licService, HttpContext ctx) =>
        {
            // Rejects with 403 before the registration is looked at.
            if (!LicenciaAcceso.PuedeGestionar(ctx, appState)) return Results.StatusCode(403);

            await Task.CompletedTask;

            // The reply always carries isValid false, whatever the registration holds.
            return Results.Ok(new { isValid = false, message = "Solicitud recibida correctamente." });
        }).AllowAnonymous();

        // Endpoint de Activación de Licencia
        app.MapPost("/Empresa/Licencia/Activar", async (Dictionary<string, string> data, EnlaceComercialPro.Services.ILicenseService licService, HttpContext ctx) =>
        {
            if (!LicenciaAcceso.PuedeGestionar(ctx, appState)) return Results.StatusCode(403);

            // Only a missing key gives 400; an empty key value still reaches the service.
            if (data == null || !data.ContainsKey("key")) return Results.BadRequest(new { success = false, message = "Clave no proporcionada." });
            
            var result = await licService.ActivateLicenseAsync(data["key"]);
            // A failed activation leaves the portal flag as it was.
            if (result.IsValid)
            {
                // Sync runtime state
                appState.IsLicenseInvalid = result.BloqueaPortal;
            }

            // success and isValid always carry the same value.
            return Results.Ok(new { 
                success = result.IsValid, 
                isValid = result.IsValid, 
                plan = result.Plan,
                clientName = result.ClientName,
                message = result.Message 
            });
        }).AllowAnonymous();

        // Endpoint para iniciar instrumentación (Bridges PRO)
        app.MapPost("/Empresa/Licencia/IniciarInstrumentacion", [Authorize(Roles = "Admin,SuperAdmin,Administrador")] async (EnlaceComercialPro.Services.ILicenseService licService) =>
        {
            var result = await licService.ValidateLicenseAsync();
            // Unlike activation, the flag is updated even when validation fails.
            appState.IsLicenseInvalid = result.BloqueaPortal;

            if (result.IsValid)
            {
                // Bridges are refreshed only after a valid result.
                await licService.RefreshBridgeAsync();
            }

            return Results.Ok(new { success = result.IsValid, plan = result.Plan, daysLeft = result.DaysLeft });
        });

        // Estado de módulos licenciados
        app.MapGet("/Empresa/Licencia/EstadoModulos", [Authorize(Roles = "Admin,SuperAdmin,Administrador")] (LicenciaEstadoServicio estado) =>
        {
            return Results.Ok(estado.EstadoModulos());
        });

        // Open to anonymous callers; the request context goes to the service.
        app.MapGet("/Empresa/Licencia/Estado", async (LicenciaEstadoServicio estado, HttpContext http) =>
        {
            return Results.Ok(await estado.EstadoAsync(http));
        }).AllowAnonymous();
    }
}
