/*
 * Request bodies for remote-access calls: an action with an optional Sub and a license key, a
 * token with a URL, and optional domains with a public base URL.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed class PeticionAccesoInternet
{
    public string Accion { get; set; }
    public string? Sub { get; set; }
    public string LicenseKey { get; set; }
    public bool ReemplazarConector { get; set; }
}

public sealed class CloudflareTokenRequest
{
    public string Token { get; set; }
    public string Url { get; set; }
}

public sealed class DominiosRequest
{
    public List<string>? Dominios { get; set; }
    public string? PublicBaseUrl { get; set; }
}
