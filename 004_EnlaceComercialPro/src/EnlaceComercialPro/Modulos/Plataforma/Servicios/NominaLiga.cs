/*
 * Remembers the payroll database a user last picked, in a long-lived cookie. It also finds which
 * payroll database belongs to a company, using its RFC and name. Guardar writes the shared cookie
 * and removes the per-company one. DeLaEmpresa matches the company list after stripping accents
 * and case.
 */
using Microsoft.AspNetCore.Http;
using System.Text;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Liga navegación ↔ base de nómina: la última elegida, para que el paso de Planeación a Nómina reanude
/// ahí. Es navegación, no autenticación: esta cookie solo evita mandar al empleado a la pantalla vacía de
/// "elige una base". httpOnly; el flag Secure va por la petición.
/// </summary>
public static class NominaLiga
{
    public const string CookieGlobal = "ECP_NominaEmpresa";

    public static string Cookie(string? empresa) =>
        "ECP_NominaEmpresa_" + Regex.Replace(empresa ?? "", "", "");

    public static void Guardar(HttpContext http, string db)
    {
        // The cookie lasts one year. It is marked Secure only when the current request arrived
        // over HTTPS.
        http.Response.Cookies.Append(CookieGlobal, db, new CookieOptions
        {
            HttpOnly = true, SameSite = SameSiteMode.Lax, Path = "/", Secure = http.Request.IsHttps,
            Expires = DateTimeOffset.Now.AddYears(1),
        });
        var empresa = Shield.Conexiones.EmpresaDe(http);
        // When no company is resolved for the request, only the shared cookie is written.
        if (string.IsNullOrEmpty(empresa)) return;

        // Delete uses the same "/" path the cookie would have, which is needed for the browser to
        // drop it.
        http.Response.Cookies.Delete(Cookie(empresa), new CookieOptions { Path = "/" });
    }

    /// <summary>
    /// Decomposes to FormD, drops combining marks, then uppercases. For example, "Pérez" becomes
    /// "PEREZ".
    /// </summary>
    private static string Normalizar(string? s) =>
        new string(System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Where(
            (s ?? "").Normalize(NormalizationForm.FormD),
            c => System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) != System.Globalization.UnicodeCategory.NonSpacingMark))).ToUpperInvariant();

    /// <summary>
    /// Base de nómina de una empresa a partir del "recibo" de Planeación (RFC y nombre, en vivo). Dos campos
    /// en vez de uno: si el RFC no casa con una sola empresa se prueba el nombre; el RFC prevalece.
    /// Mayúsculas y acentos se ignoran para que no dependa de cómo lo hayan capturado. null si ninguno casa.
    /// </summary>
    public static string? DeLaEmpresa(IReadOnlyList<NominaEmpresa> lista, string? rfcEmpresa, string? nombreEmpresa)
    {
        var rfc = Normalizar(rfcEmpresa);
        // The RFC is tried only when it has at least 9 characters after normalizing. Zero matches
        // or several (for example, two companies sharing an RFC) fall through to the name.
        if (rfc.Length >= 9)
        {
            var porRfc = lista.Where(e => Normalizar(e.Rfc) == rfc).ToList();
            if (porRfc.Count == 1) return porRfc[0].Db;
        }
        var nom = Normalizar(nombreEmpresa);
        // Names shorter than 4 characters are skipped. Two companies with the same normalized name
        // give null rather than a guess.
        if (nom.Length >= 4)
        {
            var porNombre = lista.Where(e => Normalizar(e.Nombre) == nom).ToList();
            if (porNombre.Count == 1) return porNombre[0].Db;
        }
        return null;
    }
}
