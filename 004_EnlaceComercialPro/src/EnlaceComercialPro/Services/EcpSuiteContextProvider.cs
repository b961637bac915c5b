/*
 * Supplies suite context from the current HTTP request: a fixed app identifier, the user's "Role"
 * claim values exposed as both Permisos and Roles, and the path plus query string. Without an
 * HttpContext, these are empty.
 */
using Microsoft.AspNetCore.Http;
using EnlaceSuite.Shared.Services;

namespace EnlaceComercialPro.Services;

public class EcpSuiteContextProvider : ISuiteContextProvider
{
    private readonly IHttpContextAccessor _http;

    public EcpSuiteContextProvider(IHttpContextAccessor http)
    {
        _http = http;
    }

    public string AppActual => "ENLACE_COMERCIAL_PRO";

    public IReadOnlyCollection<string> Permisos =>
        _http.HttpContext?.User?.FindAll("Role").Select(c => c.Value).ToArray() ?? [];

    public IReadOnlyCollection<string> Roles =>
        _http.HttpContext?.User?.FindAll("Role").Select(c => c.Value).ToArray() ?? [];

    public string UrlActual =>
        _http.HttpContext?.Request is { } req
            ? req.Path.Value + req.QueryString.Value
            : "";
}
