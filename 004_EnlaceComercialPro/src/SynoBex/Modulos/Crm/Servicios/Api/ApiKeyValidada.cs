/*
 * Holds the validated key that ApiKeyAuthFilter attaches to the request and answers scope checks
 * against its list.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Api;

/// <summary>
/// Contexto que el filtro deja adjunto al request cuando la API key es válida.
/// Tres campos primitivos: cero referencias de código a entidades CRM.
/// </summary>
public class ApiKeyValidada
{
    public int    IdApiKey  { get; set; }
    public string EmpresaId { get; set; }
    public string Scopes    { get; set; } = ""; // CSV

    /// <summary>
    /// Both sides are wrapped in commas so only whole entries match, ignoring case: "read, write"
    /// becomes ",read,write,", where "write" matches but "wri" does not.
    /// </summary>
    public bool TieneScope(string s) => string.Concat(",", (Scopes ?? "").ToLowerInvariant()
        .Replace(" ", ""), ",")
        .Contains(string.Concat(",", (s ?? "").ToLowerInvariant(), ","));
}
