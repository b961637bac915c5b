/*
 * Written from its caller (MisDatosController): the self-service data page's calls. The link is
 * "empresa-token" (SolicitudesCambioService.CrearEnlaceAsync); PartirToken splits it and the rest
 * goes to SolicitudesCambioService.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal;

public static class PersonalJornadaService
{
    // CrearEnlaceAsync makes the token from 36 random bytes: 48 base64url characters, which may
    // themselves hold '-', so the company is everything before the last 49 characters.
    const int LargoToken = 48;

    public static (string Empresa, string Secreto)? PartirToken(string? token)
    {
        var t = (token ?? "").Trim();
        if (t.Length <= LargoToken + 1 || t.Length > 200 || t[^(LargoToken + 1)] != '-') return null;
        var empresa = t[..^(LargoToken + 1)];
        var secreto = t[^LargoToken..];
        if (empresa.Trim().Length == 0 || !secreto.All(c => char.IsAsciiLetterOrDigit(c) || c == '-' || c == '_')) return null;
        return (empresa, secreto);
    }

    public static Task<object?> InfoMisDatosAsync(string conexion, string secreto)
        => SolicitudesCambioService.InfoAsync(conexion, secreto);

    public static Task<(bool ok, string msg)?> MisDatosSolicitarAsync(string conexion, IConfiguration config, string empresa, string secreto,
        string? campo, IDictionary<string, string?> entrada, byte[]? archivo, string? nombreArchivo)
        => SolicitudesCambioService.SolicitarAsync(conexion, config, empresa, secreto, campo ?? "", entrada, archivo, nombreArchivo);

    public static Task<bool?> MisDatosCancelarAsync(string conexion, string secreto, int solicitud)
        => SolicitudesCambioService.CancelarAsync(conexion, secreto, solicitud);
}
