/*
 * Runs the Google OAuth authorization-code flow that links a Drive account, and passes admin
 * backup settings on to RespaldoOffsiteServicio. Connect creates a one-time random state, keeps it
 * in a static dictionary shared by all requests, and redirects to Google. Callback accepts
 * anonymous requests, but it must consume that state before it exchanges the code through
 * ConectarAsync with the same redirect URI. The remaining endpoints are anti-forgery-checked POSTs
 * that validate their input and delegate to the service. Callback replies are full HTML pages
 * because the browser lands on that URL directly.
 */
using System.Collections.Concurrent;
using System.Security.Cryptography;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

[Route("api/backup-offsite")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[ModuloActivo("MOD_RESPALDOS", "MOD_RESPALDOS_GRP")]
public class BackupOffsiteController : ControllerBase
{
    private readonly IConfiguration _config;
    private readonly RespaldoOffsiteServicio _offsite;
    private readonly ILogger<BackupOffsiteController> _log;
    /// <summary>
    /// Static so it outlives the per-request controller instances. Entries are keyed by the hex
    /// state and leave only when consumed or when a later NuevoState sweeps them after their
    /// 15-minute expiry.
    /// </summary>
    private static readonly ConcurrentDictionary<string, StatePendiente> _pendientes = new();

    private sealed record StatePendiente(string Usuario, DateTime Exp);

    public BackupOffsiteController(
        IConfiguration config,
        RespaldoOffsiteServicio offsite,
        ILogger<BackupOffsiteController> log)
    {
        _config = config; _offsite = offsite; _log = log;
    }

    /// <summary>
    /// Expired entries are swept first so abandoned sign-ins don't pile up. Sixteen random bytes
    /// become a 32-character hex state, and a null user is stored as an empty string.
    /// </summary>
    private static string NuevoState(string usuario)
    {
        // Mantener limpio el TTL.
        foreach (var kvp in _pendientes)
            if (DateTime.UtcNow > kvp.Value.Exp) _pendientes.TryRemove(kvp.Key, out _);
        var state = Convert.ToHexString(RandomNumberGenerator.GetBytes(16));
        _pendientes[state] = new StatePendiente(usuario ?? "", DateTime.UtcNow.AddMinutes(15));
        return state;
    }

    /// <summary>
    /// TryRemove makes each state single-use even when it has expired, so an expired state is
    /// deleted and rejected. A retry after expiry needs a new Connect.
    /// </summary>
    private static bool ConsumirState(string nonce)
    {
        if (string.IsNullOrEmpty(nonce)) return false;
        if (!_pendientes.TryRemove(nonce, out var item)) return false;
        return DateTime.UtcNow <= item.Exp;
    }

    // El redirect URI debe coincidir EXACTO con el registrado en Cloud Console.
    private string RedirectUri =>
        UrlPublica.Base(Request, _config) + "/api/backup-offsite/google/callback";

    // ---------- OAuth: conectar la cuenta de Google -----------------
    // El admin abre esta URL y autoriza la APP con su cuenta de Google.
    [HttpGet("google/connect")]
    public IActionResult Connect()
    {
        var clientId = _offsite.ClientId;
        if (string.IsNullOrWhiteSpace(clientId))
            return BadRequest("Capture el Client ID de Google en Opciones de Correo y guarde antes de conectar.");

        // The state is the only link between this redirect and the later anonymous Callback.
        var state = NuevoState(User?.Identity?.Name);
        // access_type=offline with prompt=consent asks Google for a refresh token on every
        // connection, and Callback checks for one. The scope requests full Drive access.
        var auth = "https://accounts.google.com/o/oauth2/v2/auth?client_id=" + Uri.EscapeDataString(clientId)
                 + "&redirect_uri=" + Uri.EscapeDataString(RedirectUri)
                 + "&response_type=code&access_type=offline&prompt=consent&scope=" + Uri.EscapeDataString("https://www.googleapis.com/auth/drive")
                 + "&state=" + Uri.EscapeDataString(state);
        return Redirect(auth);
    }

    // Google regresa aquí. Intercambia el código de autorización.
    [HttpGet("google/callback")]
    [AllowAnonymous]
    public async Task<IActionResult> Callback(
        [FromQuery] string code, [FromQuery] string state, [FromQuery] string error)
    {
        if (!string.IsNullOrEmpty(error))
            return Html($"<h3>Google rechazó la conexión: {System.Net.WebUtility.HtmlEncode(error)}</h3>");
        if (string.IsNullOrWhiteSpace(code))
            return Html("<h3>No se recibió el código de autorización.</h3>");
        // The error and code checks run before this one, so a Google error leaves the state in the
        // dictionary until it expires and is swept.
        if (!ConsumirState(state))
            return Html("<h3>Sesión de conexión inválida o vencida. Intente de nuevo.</h3>");

        try
        {
            // RedirectUri is rebuilt from this request's base URL. It must match the value sent in
            // Connect or Google rejects the exchange.
            var r = await _offsite.ConectarAsync(code, RedirectUri);
            // A non-null CuerpoGoogle carries Google's rejection body, which is shown
            // HTML-encoded.
            if (r.CuerpoGoogle != null)
                return Html($"<h3>Google rechazó el intercambio del código:</h3><pre>{System.Net.WebUtility.HtmlEncode(r.CuerpoGoogle)}</pre>");
            if (r.SinRefreshToken)
                return Html("<h3>Google no devolvió refresh token. Quite el acceso de la app en su cuenta de Google y conecte de nuevo (se pide consentimiento en cada conexión).</h3>");
            return Html($"<h3 style='color:#15803d'>Conexión exitosa a Google Drive.</h3><p>Cuenta conectada: <b>{System.Net.WebUtility.HtmlEncode(r.Email)}</b>.</p><p>Ya puede cerrar esta pestaña y volver a la aplicación.</p>");
        }
        catch (Exception ex)
        {
            return Html($"<h3>Error en la conexión:</h3><pre>{System.Net.WebUtility.HtmlEncode(ex.Message)}</pre>");
        }
    }

    [HttpGet("status")]
    public async Task<IActionResult> Status() => Ok(await _offsite.EstadoAsync());

    [HttpPost("passphrase")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetPassphrase([FromForm] string passphrase)
    {
        // Rejects whitespace-only input and anything under 12 characters, so an 11-character
        // passphrase gets a 400.
        if (string.IsNullOrWhiteSpace(passphrase) || passphrase.Length < 12)
            return BadRequest("La contraseña de cifrado debe tener al menos 12 caracteres.");
        await _offsite.GuardarPassphraseAsync(passphrase, User?.Identity?.Name ?? "admin");
        return Ok(new { ok = true });
    }

    [HttpPost("folder")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetFolder([FromForm] string folder)
    {
        // Null becomes empty. The trimmed length must be 1 to 512, so a blank or spaces-only
        // folder is rejected.
        folder = (folder ?? "").Trim();
        if (folder.Length == 0 || folder.Length > 512) return BadRequest("Carpeta inválida.");
        await _offsite.GuardarCarpetaAsync(folder);
        return Ok(new { ok = true });
    }

    [HttpPost("enable")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Enable([FromForm] string enabled)
    {
        // Only the exact string "1" enables uploads. Null, "true" or "0" all disable them.
        var on = enabled == "1";
        // A non-null return from the service is an error message and is passed back as a 400.
        var err = await _offsite.ActivarAsync(on, User?.Identity?.Name ?? "admin");
        if (err != null) return BadRequest(err);
        return Ok(new { ok = true, enabled = on });
    }

    // Cuenta Google Drive: desde Opciones de Correo (OAuth).
    [HttpPost("test")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Test()
    {
        // Null means no linked account. Otherwise the tuple holds the account email and target
        // folder used by the test.
        var cuenta = await _offsite.CuentaDriveAsync();
        if (cuenta == null)
            return BadRequest("No hay una cuenta de Google conectada. Capture el Client ID, verifíquelo y conecte la cuenta en Opciones de Correo.");
        string email, carpeta;
        (email, carpeta) = cuenta.Value;
        try
        {
            // A success response carries the folder id returned by the service.
            var id = await _offsite.ProbarDriveAsync(email, carpeta);
            return Ok(new { ok = true, folderId = id });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Prueba offsite falló");
            return BadRequest("Error de conexión a Drive: " + DiagEx.ResumenCompleto(ex));
        }
    }

    // Desconectar la cuenta de Google Drive.
    [HttpPost("disconnect")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Disconnect()
    {
        try
        {
            await _offsite.DesconectarAsync(User?.Identity?.Name ?? "admin");
            return Ok(new { ok = true });
        }
        catch (Exception ex) { return BadRequest("Error: " + ex.Message); }
    }

    /// <summary>
    /// Inserts inner into the page unchanged, so callers must HTML-encode any external text first,
    /// as every Callback branch does.
    /// </summary>
    private ContentResult Html(string inner) => Content(
        $"<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>Offsite</title>" +
        "<style>body{font-family:'Segoe UI',Roboto,Arial,sans-serif;padding:40px;max-width:640px;margin:auto;text-align:center}" +
        "h3{font-weight:600}pre{text-align:left;background:#f3f4f6;padding:12px;border-radius:6px;overflow:auto}</style></head>" +
        $"<body>{inner}<p>Puede cerrar esta pestaña y volver a la aplicación.</p></body></html>",
        "text/html; charset=utf-8"
    );
}
