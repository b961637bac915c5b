/*
 * Seat checks of the licence before a user or a driver-app account is activated: null when a seat
 * is free, else the reason. A licence that is not valid gives no seat. Written from their callers
 * (GestionUsuariosServicio, AccesoAppChofer).
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class CupoLicencia
{
    public static async Task<string?> ValidarCupoUsuarioAsync(this ILicenseService licencia)
    {
        var info = licencia.GetCachedLicense();
        if (info == null || !info.IsValid)
            return "La licencia no está vigente: no se pueden activar usuarios.";
        if (info.MaxUsers <= 0) return null;
        int actuales;
        try { actuales = await licencia.GetCurrentUserCountAsync(); }
        catch (InvalidOperationException ex) { return ex.Message; }
        return actuales >= info.MaxUsers
            ? $"Se alcanzó el límite de {info.MaxUsers} usuarios de la licencia."
            : null;
    }

    /// <summary>
    /// Worker-app seats of the licence: none (0) when the licence is not valid, null when a valid
    /// licence sets no limit.
    /// </summary>
    public static int? CupoTrabajadores(this ILicenseService licencia)
    {
        var info = licencia.GetCachedLicense();
        if (info == null || !info.IsValid) return 0;
        return info.MaxWorkers > 0 ? info.MaxWorkers : null;
    }

    /// <summary>Driver-app accounts are portal users too, so they take a user seat.</summary>
    public static Task<string?> ValidarCupoAppChoferAsync(this ILicenseService licencia)
        => licencia.ValidarCupoUsuarioAsync();
}
