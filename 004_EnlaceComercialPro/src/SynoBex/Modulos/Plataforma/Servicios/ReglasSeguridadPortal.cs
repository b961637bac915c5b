/*
 * Pure portal security decisions that take plain values and return an answer, with no server or
 * network. EsInterno decides from roles and the eca_interno claim whether a signed-in user is
 * internal staff. For a rate-limited request, Es429Navegacion chooses between the HTML page and
 * the JSON body. SegundosEspera429 yields the one wait value that Html429 and Json429 both print,
 * and RutaTelemetria and Telemetria429 build the log line. RechazarSesion compares stored account
 * data with the cookie, and Global and Politicas hold fixed permit counts per time window, with a
 * path prefix only for agente and archivos.
 */
using System.Collections.Concurrent;
using System.Runtime.CompilerServices;
using System.Security.Claims;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras de la seguridad del portal (decisiones sin IO, probables sin servidor ni red):
/// - Roles internos: SuperAdmin, Admin y Facturacion son el equipo de soporte interno;
///   el resto es cliente.
/// - Forma de la respuesta 429: HTML para quien navega, JSON para peticiones internas.
/// - Fetch/XHR: navegación real vs peticiones internas.
/// - Sesión y claims: cortes de sesión por cuenta desactivada y por claims cambiados.
/// - Límites de peticiones: el global y los de cada política.
/// </summary>
public static class ReglasSeguridadPortal
{
    /// <summary>Cuerpo superficial para 401: mismo contrato de error que la API (campos
    /// error/message), para que un handler cliente lo procese igual que su 403.</summary>
    public const string Json401 =
        "{\"error\":\"unauthenticated\",\"message\":\"Sesion expirada. Recarga la pagina y vuelve a iniciar sesion.\"}";

    /// <summary>Cuerpo superficial para 403: aviso corto con el mismo contrato de error
    /// (campos error/message).</summary>
    public const string Json403 =
        "{\"error\":\"forbidden\",\"message\":\"Tu usuario no tiene permisos para esta operacion (se requiere rol Admin o SuperAdmin).\"}";

    /// <summary>
    /// El perfil interno —soporte: SuperAdmin, Admin o Facturacion— ve y opera todo.
    /// Si no tiene uno de esos roles, decide el claim eca_interno; sin ese claim, una cuenta
    /// antigua es interna solo si no trae ninguna de las etiquetas de rol de cliente.
    /// Sin sesión autenticada = no interno.</summary>
    public static bool EsInterno(ClaimsPrincipal? u)
    {
        // Anonymous or missing principals are never internal, even if they carry role claims.
        if (u is null || u.Identity?.IsAuthenticated != true) return false;

        // The three support roles decide before the claim is read.
        if (u.IsInRole("SuperAdmin") || u.IsInRole("Admin") || u.IsInRole("Facturacion")) return true;

        // Only the first eca_interno claim is used if several are present.
        var interno = u.FindFirst("eca_interno")?.Value;
        // A claim value that IAgente.APremium accepts marks the account internal.
        if (IAgente.APremium(interno)) return true;
        // A value exactly equal to CuentaPortal.ValorPremium (ordinal, case-sensitive) marks it
        // external. Any other value, or no claim at all, falls to the role test below.
        if (string.Equals(interno, CuentaPortal.ValorPremium)) return false;

        // Cuenta antigua emitida antes de la politica explicita: cualquier etiqueta de cliente la excluye.
        return !u.IsInRole("cliente") && !u.IsInRole("SecretariaLegal") && !u.IsInRole("Gerente")
            && !u.IsInRole("Contabilidad") && !u.IsInRole("Contador")
            && !u.IsInRole("cliente-subusuario");
    }

    /// <summary>
    /// Las páginas que el guía de asistencia lee en segundo plano: solo GET y solo estas rutas
    /// exactas.
    /// </summary>
    public static bool EsGuiaAsistencia(string metodo, string ruta) =>
        HttpMethods.IsGet(metodo)
        && (string.Equals(ruta, "/plataforma/comercial", StringComparison.OrdinalIgnoreCase)
            || string.Equals(ruta, "/plataforma/informacion", StringComparison.OrdinalIgnoreCase)
            || string.Equals(ruta, "/operacion/comercial", StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// ¿La respuesta del 429 va a una persona que navega (HTML)? Solo GET: Sec-Fetch-Dest
    /// document o iframe; sin Sec-Fetch-Dest o con empty, solo si acepta text/html y no viene
    /// marcada como XMLHttpRequest.
    /// </summary>
    public static bool Es429Navegacion(string metodo, string? secFetchDest, string? accept, string? xRequestedWith)
    {
        // Only GET can receive the HTML page; POST or HEAD always get JSON.
        if (!HttpMethods.IsGet(metodo)) return false;
        // Compared exactly and case-sensitively.
        if (secFetchDest == "document" || secFetchDest == "iframe") return true;
        // Only an empty string or "empty" reaches the Accept check; any other value, including
        // null, returns false here.
        if (secFetchDest != "" && secFetchDest != "empty") return false;
        // Sec-Fetch-Dest "", Accept text/html,application/xhtml+xml and no X-Requested-With gives
        // HTML; adding X-Requested-With XMLHttpRequest gives JSON.
        return accept?.Contains("text/html", StringComparison.OrdinalIgnoreCase) is true
            && xRequestedWith != "XMLHttpRequest";
    }

    /// <summary>
    /// Segundos de espera para el Retry-After del 429 — la fuente única del campo y del texto
    /// «Espera N s.». Sin valor numérico válido, 5; nunca más de 90.
    /// </summary>
    public static int SegundosEspera429(string? retryAfter) =>
        Math.Min(int.TryParse(retryAfter, out var segundos) && segundos >= 1 ? segundos : 5, 90);

    /// <summary>
    /// Ruta para la bitácora, recortada. Sin ruta, «(null)».
    /// </summary>
    public static string RutaTelemetria(string? ruta)
    {
        // An empty path is logged as (null) too.
        var seguro = string.IsNullOrEmpty(ruta) ? "(null)" : ruta;
        // Paths longer than 512 characters keep only their first 512.
        return seguro.Length <= 512 ? seguro : seguro[..512];
    }

    /// <summary>
    /// Línea única de bitácora para un 429, con los mismos tokens en todas las ramas.
    /// </summary>
    public static string Telemetria429(string ip, string? metodo, string? ruta, string limite, string espera) =>
        $"429 ipaddr={ip} Method={metodo} path={ruta} limit={limite} retry={espera}s";

    /// <summary>
    /// Página HTML del 429 para quien navega; el cuerpo JSON (Json429) comparte el mismo valor
    /// de espera.
    /// </summary>
    public static string Html429(int seg)
    {
        var titulo = "<!DOCTYPE html><html lang=\"es\"><head><meta charset=\"utf-8\"><title>Servicio temporalmente saturado</title></head><body><h1>Servicio temporalmente saturado</h1>";
        var mensaje = $"<p>El portal está recibiendo muchas peticiones. Espera {seg} s. y vuelve a intentar.</p>";
        var separador = "<p>";
        var vuelve = $"Vuelve a intentar en {seg} s.</p></body></html>";
        // The wait appears twice, in mensaje and in vuelve, and both take the same seg.
        return string.Concat(titulo, mensaje, separador, vuelve);
    }

    /// <summary>Cuerpo superficial del 429 para scripts fetch ({"error":"too_many_requests",
    /// "wait_seconds":N}).
    /// </summary>
    public static string Json429(int seg) =>
        $"{{\"error\":\"too_many_requests\",\"wait_seconds\":{seg}}}";

    /// <summary>¿Es una petición interna (fetch/XHR) y no una navegación? Sec-Fetch-Mode
    /// presente y distinto de navigate, o cabecera X-Requested-With: XMLHttpRequest.</summary>
    public static bool EsFetchXhr(string secFetchMode, string? xRequestedWith) =>
        (secFetchMode.Length > 0 && !string.Equals(secFetchMode, "navigate", StringComparison.OrdinalIgnoreCase))
        || string.Equals(xRequestedWith, "XMLHttpRequest", StringComparison.OrdinalIgnoreCase);

    /// <summary>¿Se corta la sesión? Sí si la cuenta no existe o está desactivada, o si el
    /// sello de seguridad de la base ya no coincide con el de la cookie.</summary>
    public static bool RechazarSesion(bool encontrado, bool activo, string? stampBase, string? stampCookie)
    {
        // A missing or disabled account ends the session before any stamp is compared.
        if (!encontrado || !activo) return true;
        // With no stamp stored in the base, the session is kept whatever the cookie holds.
        if (string.IsNullOrEmpty(stampBase)) return false;
        // A null cookie stamp counts as empty and so never matches a stored one. The comparison is
        // ordinal, so "abc" against "ABC" cuts the session.
        return !string.Equals(stampCookie ?? "", stampBase, StringComparison.Ordinal);
    }

    /// <summary>¿Cambiaron los permisos o el rol respecto de lo que trae la cookie?</summary>
    public static bool ClaimsCambiaron(string? permisosCookie, string? rolCookie, string? permisosBase, string? rolBase) =>
        permisosCookie != permisosBase || rolCookie != rolBase;

    /// <summary>Límite global de peticiones por cliente.</summary>
    public static readonly Limite Global = new(100, TimeSpan.FromSeconds(1));

    /// <summary>Límites por política, con prefijo de ruta cuando aplica.</summary>
    public static readonly IReadOnlyDictionary<string, Limite> Politicas = new Dictionary<string, Limite>
    {
        ["login"] = new(30, TimeSpan.FromSeconds(10)),
        ["recuperacion"] = new(8, TimeSpan.FromMinutes(1)),
        ["api"] = new(20, TimeSpan.FromMinutes(5)),
        ["exportacion"] = new(90, TimeSpan.FromMinutes(5)),
        ["agente"] = new(60, TimeSpan.FromMinutes(15), "/agente"),
        ["archivos"] = new(300, TimeSpan.FromMinutes(5), "/archivos"),
        ["registro"] = new(6, TimeSpan.FromMinutes(15)),
        ["contacto"] = new(30, TimeSpan.FromMinutes(15)),
        ["reportes"] = new(10, TimeSpan.FromMinutes(15)),
    };

    /// <summary>Permisos por ventana de tiempo y, opcionalmente, prefijo de ruta al que aplica.</summary>
    /// <summary>Nombre de politica que usan los controladores y la regla de Politicas que aplica.</summary>
    public static readonly IReadOnlyDictionary<string, string> PoliticasControladores = new Dictionary<string, string>
    {
        ["LoginPolicy"] = "login",
        ["HeavyOpPolicy"] = "exportacion",
        ["HeavyDownloadPolicy"] = "exportacion",
        ["UploadPolicy"] = "archivos",
        ["PublicFormPolicy"] = "contacto",
        ["PublicDocPolicy"] = "registro",
        ["KioscoPolicy"] = "api",
        ["AsistGuiaPolicy"] = "api",
        ["RpaPolicy"] = "agente",
    };

    public const string CabeceraRechazo = "X-Limite-Peticiones";
    public const string ValorCabeceraRechazo = "1";

    public sealed record Limite(int Permisos, TimeSpan Ventana, string Prefijo = "");
}
