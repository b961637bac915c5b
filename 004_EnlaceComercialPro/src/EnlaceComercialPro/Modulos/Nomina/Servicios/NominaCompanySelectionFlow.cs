/*
 * Remembers the payroll company the user picked in the "nomina_db" cookie, the one
 * NominaCompanyContext reads first on each request. Written from its caller (NominaController).
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public static class NominaCompanySelectionFlow
{
    public const string Cookie = "nomina_db";

    public static void SetSelectedDb(HttpContext ctx, string db)
        => ctx.Response.Cookies.Append(Cookie, db.Trim(), new CookieOptions
        {
            HttpOnly = true,
            IsEssential = true,
            SameSite = SameSiteMode.Lax,
            Secure = ctx.Request.IsHttps,
            Expires = DateTimeOffset.UtcNow.AddDays(30),
        });
}
