/*
 * Razor page that shows the license state, accepts an activation key or a trial request, and keeps
 * the shared app state's license-blocked flag matched to the server's answer. Every handler calls
 * Permitir first. When it refuses, GET stops with Licencia left null and POST answers 403. After
 * an accepted activation or trial, the page shows that result directly. After a rejection, it
 * revalidates so the current real license is shown next to the rejection message.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;

namespace EnlaceComercialPro.Pages;

/// <summary>Pantalla de licencia: estado segun el servidor, activacion con clave y solicitud de prueba.</summary>
[AllowAnonymous]
public class AdminLicenciaModel : PageModel
{
    private readonly ILicenseService _lic;
    private readonly AppStateService _estado;

    public AdminLicenciaModel(ILicenseService lic, AppStateService estado)
    {
        _lic = lic;
        _estado = estado;
    }

    public bool PuedeGestionar { get; private set; }
    public LicenseInfo? Licencia { get; private set; }
    public string? Operacion { get; private set; }
    public string? Respuesta { get; private set; }

    public async Task OnGetAsync()
    {
        if (!Permitir()) return;
        Licencia = await _lic.ValidateLicenseAsync();
        // In setup mode the blocked flag is left as it is.
        if (!_estado.IsSetupMode) _estado.IsLicenseInvalid = Licencia.BloqueaPortal;
    }

    public async Task<IActionResult> OnPostActivarAsync(string clave)
    {
        if (!Permitir()) return StatusCode(403);
        var r = await _lic.ActivateLicenseAsync(clave ?? "");
        // A rejected key or trial leaves the blocked flag unchanged.
        if (r.IsValid) _estado.IsLicenseInvalid = r.BloqueaPortal;
        Operacion = "Activación";
        Respuesta = r.IsValid ? $"Licencia activada: {r.Plan}" : "Rechazada — " + r.Message;
        Licencia = r.IsValid ? r : await _lic.ValidateLicenseAsync();
        return Page();
    }

    public async Task<IActionResult> OnPostPruebaAsync(TrialRegistration registro)
    {
        if (!Permitir()) return StatusCode(403);
        var r = await _lic.RequestTrialAsync(registro);
        if (r.IsValid) _estado.IsLicenseInvalid = r.BloqueaPortal;
        Operacion = "Solicitud de prueba";
        Respuesta = r.IsValid ? "Prueba concedida." : "Rechazada — " + r.Message;
        Licencia = r.IsValid ? r : await _lic.ValidateLicenseAsync();
        return Page();
    }

    /// <summary>
    /// The assignment both answers the check and stores the result for the view, so a refused
    /// request renders with PuedeGestionar false.
    /// </summary>
    private bool Permitir() => PuedeGestionar = LicenciaAcceso.PuedeGestionar(HttpContext, _estado);
}
