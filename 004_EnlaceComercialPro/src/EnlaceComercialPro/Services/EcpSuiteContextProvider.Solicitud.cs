/*
 * Gives shared suite code the current app code, the user's role claims and the request URL, read
 * from HttpContext on every property access. Outside a request, or with no user, it returns empty
 * collections and an empty string.
 */
using Microsoft.AspNetCore.Http;
using EnlaceSuite.Shared.Services;
using System.Security.Claims;
using System.IO;

namespace EnlaceComercialPro.Services
{
    public class EcpSuiteContextProvider : ISuiteContextProvider
    {
        private readonly IHttpContextAccessor _http;

        public EcpSuiteContextProvider(IHttpContextAccessor http)
        {
            _http = http;
        }

        public string AppActual => "ECP";

        public IReadOnlyCollection<string> Permisos
        {
            get
            {
                var user = _http.HttpContext?.User;
                if (user is null) return Array.Empty<string>();

                // The values of all role claims are returned. Permisos and Roles build the same
                // list.
                return user.FindAll(ClaimTypes.Role).Select(c => c.Value).ToArray();
            }
        }

        public IReadOnlyCollection<string> Roles
        {
            get
            {
                var user = _http.HttpContext?.User;
                if (user is null) return Array.Empty<string>();

                return user.FindAll(ClaimTypes.Role).Select(c => c.Value).ToArray();
            }
        }

        public string UrlActual
        {
            get
            {
                var req = _http.HttpContext?.Request;
                if (req is null) return "";
                // The path and query string are concatenated, so /facturas with ?page=2 yields
                // /facturas?page=2.
                return req.Path.Value + req.QueryString.Value;
            }
        }
    }
}
