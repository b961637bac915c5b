/*
 * Public, token-gated endpoints let a phone register or renew the reference face photo of an
 * attendance file. The GET route serves only the page shell, and every action that needs the token
 * receives it in a POST body. EnlaceAsync is the shared gate: Info reports whose file it is and
 * the photo status, Guia returns centering advice without saving anything, and Enviar verifies and
 * stores the two photos. Guia keeps a static per-token cache so repeated guidance calls skip the
 * link and file lookups until the entry expires.
 */
using System.Collections.Concurrent;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// El enlace también sirve para registrar/renovar la FOTO DE REFERENCIA
/// del expediente desde el celular, sin el kiosco.
///
/// Es PÚBLICO PERO CON CANDADO DEL TOKEN: el enlace debe estar activo, vigente
/// y sin usar. Solo atiende enlaces con EsRostro.
///
/// La ruta GET solo entrega la página; el token viaja en el cuerpo (fetch POST),
/// así un GET de navegador/proxy/log de la URL no registra la foto ni
/// consume el enlace.
/// </summary>
[AllowAnonymous]
[Route("asistencia/rostro")]
public class AsistenciaRostroRegistroController : Controller
{
    private readonly IConfiguration _config;
    private readonly ILogger<AsistenciaRostroRegistroController> _log;

    /// <summary>
    /// Shown both when the token fails validation and when the link is not a face link, so the user
    /// cannot tell those two cases apart.
    /// </summary>
    private const string MsgNoValido = "Este enlace ya no sirve. Regresa a la app y toca «Mi foto para el reconocimiento» otra vez.";

    public AsistenciaRostroRegistroController(IConfiguration config, ILogger<AsistenciaRostroRegistroController> log)
    {
        _config = config; _log = log;
    }

    /// <summary>Página que muestra la ruta sin token (solo carga el cascarón y
    /// pide el token por el cuerpo).</summary>
    [AllowAnonymous, HttpGet("")]
    public IActionResult Pagina()
    {
        // no-store stops browsers and proxies from keeping a copy of the shell response.
        Response.Headers["Cache-Control"] = "no-store";
        return View("RostroRegistro");
    }

    /// <summary>Valida el enlace (es rostro, sin usar, vigente y activo).</summary>
    private async Task<((string Empresa, string ConStr, EnlaceChecada Enlace)? Datos, string? Mensaje)> EnlaceAsync(string? token)
    {
        var r = await AsistenciaEnlace.ValidarAsync(HttpContext.RequestServices, token ?? "");
        // Links without EsRostro are refused with the generic message, even when their token is
        // otherwise valid.
        if (r is null || !r.Value.Item3.EsRostro) return (null, MsgNoValido);
        var e = r.Value.Item3;
        // The checks run in order (used, then expired, then status), and the first failing one
        // picks the message. Expira is compared against local time here.
        if (e.Usado != null) return (null, "Este enlace ya se usó. Regresa a la app y pide uno nuevo.");
        if (e.Expira <= DateTime.Now) return (null, "Este enlace ya venció. Regresa a la app y pide uno nuevo.");
        if (!string.Equals(e.Estatus, "Activo", StringComparison.OrdinalIgnoreCase)) return (null, "Este enlace ya no está activo.");
        return (r, null);
    }

    public sealed class TokenDto { public string? Token { get; set; } }

    /// <summary>Paso 1 — quién es y el estado de su foto de referencia.</summary>
    [AllowAnonymous, HttpPost("api/info"), Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("KioscoPolicy"), IgnoreAntiforgeryToken]
    public async Task<IActionResult> Info([FromBody] TokenDto d)
    {
        try
        {
            // An empty body leaves d null, and the null token goes on to the validation call.
            var (datos, mensajeEnlace) = await EnlaceAsync(d?.Token);
            if (datos is null) return Ok(new { ok = false, mensaje = mensajeEnlace });
            var e = datos.Value.Enlace;
            // Only the first three values are used here; the size value is read by Guia.
            var (existe, registrado, pendiente, _) = await AsistenciaSeguridad.EstadoRostroAsync(datos.Value.ConStr, e.ExpedienteId);
            if (!existe) return Ok(new { ok = false, mensaje = "No encontramos tu expediente. Pide ayuda a tu encargado." });
            return Ok(new
            {
                ok = true,
                nombre = string.IsNullOrWhiteSpace(e.Nombre) ? e.NombreCompleto : e.Nombre.Trim(),
                registrado,
                pendiente,
                aviso = "Enlace Comercial Suite",
                segundos = (int)Math.Max(0, (e.Expira - DateTime.Now).TotalSeconds)
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "KIOSCO: fallo en info del enlace de foto");
            return StatusCode(500, new { ok = false, mensaje = "Error interno. Intenta de nuevo en unos minutos." });
        }
    }

    public sealed class GuiaDto { public string? Token { get; set; } public string? Foto { get; set; } }

    // Guía de centrado SIN guardar la foto: valida el token y devuelve si la
    // CARA está centrada y qué moverse, para que el empleado corrija ANTES de
    // enviar. El estado del expediente se cachea por token (hash) hasta que el
    // enlace vence o pasa el tope, para no consultarlo en cada guía.
    // ConcurrentDictionary, NO Dictionary: las guías llegan concurrentes y un
    // Dictionary escrito sin candado truena con "Collection was modified".
    static readonly ConcurrentDictionary<string, (DateTime expira, double tamanoPx)> _guiaOk = new();

    [AllowAnonymous, HttpPost("api/guia"), Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("AsistGuiaPolicy"), IgnoreAntiforgeryToken, RequestSizeLimit(200000)]
    public async Task<IActionResult> Guia([FromBody] GuiaDto d, [FromServices] RostroServicio rostro)
    {
        try
        {
            var token = (d?.Token ?? "").Trim();
            // Rejects empty or oversized tokens before any hashing or database work.
            if (token.Length == 0 || token.Length > 512) return Ok(new { ok = false });
            // The cache key is the SHA-256 hex of the token, so the raw token is never kept as a
            // key.
            var cacheKey = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(token)));
            // A missing or expired entry forces full link validation and a new file lookup.
            if (!_guiaOk.TryGetValue(cacheKey, out var centOk) || centOk.expira <= DateTime.UtcNow)
            {
                var (datos, _) = await EnlaceAsync(token);
                if (datos is null || !OperatingSystem.IsWindows())
                {
                    // Drops any stale entry so a rejected token stops getting guidance. This path
                    // also runs when the server is not on Windows.
                    _guiaOk.TryRemove(cacheKey, out _);
                    return Ok(new { ok = false });
                }
                var (_, _, _, tamanoPx) = await AsistenciaSeguridad.EstadoRostroAsync(datos.Value.ConStr, datos.Value.Enlace.ExpedienteId);
                // se acota a 512 entradas
                if (_guiaOk.Count > 512) _guiaOk.Clear();
                var exp = datos.Value.Enlace.Expira.ToUniversalTime();
                var max1h = DateTime.UtcNow.AddHours(1);
                // The entry lives until the link expires, capped at one hour: a link ending in 20
                // minutes caches for 20 minutes, and one ending in 3 hours caches for 1 hour.
                centOk = (exp <= max1h ? exp : max1h, tamanoPx);
                _guiaOk[cacheKey] = centOk;
            }
            // The cache only skips the token and file work; the photo is read and analyzed on
            // every call.
            var fotoBs = AsistenciaSeguridad.LeerBase64(d?.Foto, 4);
            if (fotoBs is null) return Ok(new { ok = false });
            var guia = await rostro.GuiaAsync(fotoBs, HttpContext.RequestAborted);
            if (guia.Error is not null) return Ok(new { ok = false });
            // The face guidance is scored against the tamanoPx taken from the file's status.
            return Ok(RostroOpciones.FotoReferenciaCalidadConSaturacion(guia, centOk.tamanoPx));
        }
        catch (OperationCanceledException)
        {
            // A client abort ends quietly with ok false and nothing is logged.
            return Ok(new { ok = false });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "KIOSCO: fallo en la guía del enlace de foto");
            return Ok(new { ok = false });
        }
    }

    public sealed class EnviarDto { public string? Token { get; set; } public bool Acepto { get; set; } public string? Foto { get; set; } public string? Foto2 { get; set; } }

    /// <summary>Paso 2 — registrar la foto del rostro en el expediente.</summary>
    [AllowAnonymous, HttpPost("api/enviar"), Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("KioscoPolicy"), IgnoreAntiforgeryToken, RequestSizeLimit(1000000)]
    public async Task<IActionResult> Enviar([FromBody] EnviarDto d, [FromServices] RostroServicio rostro)
    {
        try
        {
            var (datos, mensajeEnlace) = await EnlaceAsync(d?.Token);
            if (datos is null) return Ok(new { ok = false, mensaje = mensajeEnlace });
            // Consent is checked only after the link is valid. A missing consent keeps reintentar
            // true so the page can ask again.
            if (!d!.Acepto) return Ok(new { ok = false, reintentar = true, mensaje = "Falta aceptar el aviso de privacidad." });

            // 2 fotos: la cara (cámara delantera) y la foto con la identificación
            // (cámara trasera).
            var fotoBs = AsistenciaSeguridad.LeerBase64(d.Foto, 5);
            var fotoRefBs = AsistenciaSeguridad.LeerBase64(d.Foto2, 5);
            // Both photos are required, and either one failing to decode stops the request before
            // any verification.
            if (fotoBs is null || fotoRefBs is null) return Ok(new { ok = false, reintentar = true, mensaje = "Falta la cara (cámara delantera) o la foto con tu INE (cámara trasera)." });

            var (empresa, conStr, e) = datos.Value;
            // The storage root for the company gets a trailing separator, so file names can be
            // appended to it directly.
            var rutaFotos = AsistenciaCalculo.RaizFotos(_config, empresa) + Path.DirectorySeparatorChar;
            // Verification and saving both happen in this call, keyed by the link Id and the file
            // id. The response flags reintentar exactly when verification fails.
            var (verificada, mensaje) = await AsistenciaSeguridad.VerificarFotoReferenciaAsync(conStr, rostro, rutaFotos, e.Id, e.ExpedienteId, fotoBs, fotoRefBs);
            // Only successful updates are logged.
            if (verificada) _log.LogWarning("KIOSCO: foto del expediente {Exp} actualizada por enlace", e.ExpedienteId);
            return Ok(new { ok = verificada, reintentar = !verificada, mensaje });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "KIOSCO: error al registrar la foto del enlace");
            return StatusCode(500, new { ok = false, mensaje = "Error interno. Intenta de nuevo en unos minutos." });
        }
    }
}
