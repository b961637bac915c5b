/*
 * For a signed-in user without a global admin role, this picks the active company from the user's
 * claims and a cookie, keeping only companies that BridgePoolRegistry contains. When no company
 * fits, it flags the request in HttpContext.Items, and SinComercialEnPeticion and SinComercial
 * read that flag later in the same request. Aplicar therefore has to run before any code that
 * reads those items. PersonalFijo and NominaFija are fixed-value contexts that only return what
 * their constructors received.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public static class ConfinamientoEmpresa
    {
        /// <summary>
        /// The same key is also written as a literal in SinComercialEnPeticion and in Aplicar, so
        /// changing it means changing all three places.
        /// </summary>
        public const string ItemSinComercial = "ECP_SinComercial";

        /// <summary>
        /// Returns true only when a context exists and Aplicar set the flag for this request; a
        /// null context gives false.
        /// </summary>
        public static bool SinComercialEnPeticion(HttpContext? ctx)
            => ctx is not null && ctx.Items.ContainsKey("ECP_SinComercial");

        /// <summary>
        /// Reports true if the request is flagged, or if the registry is non-null and empty. With a
        /// null registry and no flag it returns false, and if GetAll throws it also returns false.
        /// </summary>
        public static bool SinComercial(HttpContext ctx, BridgePoolRegistry registry)
        {
            if (SinComercialEnPeticion(ctx)) return true;
            try { return registry is not null && !registry.GetAll().Any(); }
            catch { return false; }
        }

        /// <summary>
        /// A user in any of these three roles skips the whole confinement in Aplicar.
        /// </summary>
        private static bool EsAdminGlobal(ClaimsPrincipal u)
            => u.IsInRole("SuperAdmin") || u.IsInRole("Admin") || u.IsInRole("AdminCorporativo");

        /// <summary>
        /// Reads the claims, keeps the active-company cookie if it is still allowed, and otherwise
        /// picks a new company or flags the request. It always calls next.
        /// </summary>
        public static async Task Aplicar(HttpContext context, Func<Task> next)
        {
            var user = context.User;
            if (user?.Identity?.IsAuthenticated == true && !EsAdminGlobal(user))
            {
                // The "Puntos" claim is split on '|' and blank pieces are dropped, so "A| B ||"
                // becomes ["A","B"].
                var permitidas = (user.FindFirst("Puntos")?.Value ?? "")
                    .Split('|', StringSplitOptions.RemoveEmptyEntries)
                    .Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
                var claimEmpresa = user.FindFirst("Empresa")?.Value;
                // The "Empresa" claim is used as the only allowed company just when "Puntos"
                // yields nothing.
                if (permitidas.Count == 0 && !string.IsNullOrWhiteSpace(claimEmpresa))
                    permitidas.Add(claimEmpresa.Trim());
                var activa = context.Request.Cookies[UsuarioEmpresasStore.CookieEmpresaActiva];
                // A cookie that names an allowed company (compared case-insensitively) is kept as
                // it is, and nothing is written. On this path the registry is not consulted.
                if (string.IsNullOrWhiteSpace(activa) || !permitidas.Contains(activa, StringComparer.OrdinalIgnoreCase))
                {
                    var registry = context.RequestServices.GetRequiredService<BridgePoolRegistry>();
                    // The Empresa claim wins if it is allowed and registered; otherwise the first
                    // allowed company the registry contains is used. For example, with allowed
                    // [A,B], claim C and only B registered, the choice is B.
                    var elegida = !string.IsNullOrWhiteSpace(claimEmpresa) && permitidas.Contains(claimEmpresa, StringComparer.OrdinalIgnoreCase)
                        && registry.Contains(claimEmpresa)
                            ? claimEmpresa
                            : permitidas.FirstOrDefault(p => registry.Contains(p));
                    if (!string.IsNullOrWhiteSpace(elegida))
                    {
                        // Stores the choice for the rest of this request, because the new cookie
                        // only comes back from the browser on the next request.
                        context.Items["ECP_PuntoActivaSesion"] = elegida;
                        // The cookie is HttpOnly and SameSite Strict, lasts eight hours, and is
                        // Secure only when the request came over HTTPS.
                        context.Response.Cookies.Append(UsuarioEmpresasStore.CookieEmpresaActiva, elegida, new CookieOptions
                        {
                            HttpOnly = true, Secure = context.Request.IsHttps,
                            SameSite = SameSiteMode.Strict, Expires = DateTimeOffset.UtcNow.AddHours(8),
                            IsEssential = true, Path = "/",
                        });
                    }
                    else
                    {
                        // No allowed, registered company was found. The session item is removed,
                        // the request is flagged, and a stale cookie is deleted only if the
                        // browser sent one.
                        context.Items.Remove("ECP_PuntoActivaSesion");
                        context.Items["ECP_SinComercial"] = true;
                        if (context.Request.Cookies.ContainsKey(UsuarioEmpresasStore.CookieEmpresaActiva))
                            context.Response.Cookies.Delete(UsuarioEmpresasStore.CookieEmpresaActiva, new CookieOptions
                            {
                                HttpOnly = true, Secure = context.Request.IsHttps,
                                SameSite = SameSiteMode.Strict, Path = "/",
                            });
                    }
                }
            }
            // Reached in every branch, so this step never ends the pipeline early.
            await next();
        }
    }

    /// <summary>
    /// An IPersonalContext that returns its constructor values unchanged and always reports itself
    /// as resolved. Its arguments are not checked.
    /// </summary>
    public sealed class PersonalFijo : IPersonalContext
    {
        private readonly string _empresa;
        private readonly string _nombre;
        private readonly string _connectionString;

        public PersonalFijo(string empresa, string nombre, string connectionString)
        {
            _empresa = empresa;
            _nombre = nombre;
            _connectionString = connectionString;
        }

        public bool Resuelta => true;
        public string Empresa => _empresa;
        public string Nombre => _nombre;
        public string ConnectionString => _connectionString;
    }

    /// <summary>
    /// An INominaCompanyContext with fixed values: Resolved is always true, DbDeLaEmpresa repeats
    /// Db, and CorrespondeAEmpresa and both RFC values are always null.
    /// </summary>
    public sealed class NominaFija : INominaCompanyContext
    {
        private readonly string _db;
        private readonly string _connectionString;

        public NominaFija(string db, string connectionString)
        {
            _db = db;
            _connectionString = connectionString;
        }

        public bool Resolved => true;
        public string Db => _db;
        public string ConnectionString => _connectionString;
        public string? DbDeLaEmpresa => Db;
        public bool? CorrespondeAEmpresa => null;
        public string? RfcEmpresa => null;
        public string? RfcNomina => null;
    }
}
