/*
 * Completes the second login step after a password check has stored pre-authentication state in
 * TempData, and lets a signed-in user manage their own two-factor login. The Totp and
 * EnrollForzado actions first confirm that state is present, unexpired and consistent, then check
 * the account. They validate the code through ITotp2FAService, rebuild the claims, sign in under
 * the Bearer scheme and redirect to the stored return path. Wrong codes are counted per user name,
 * and five of them, or a lock reported by the database, block the account. Retry paths call
 * KeepPreAuth so the state survives, while every terminal path clears TempData. The Security,
 * Setup, Disable and Revocar actions work on the authenticated identity name and write an audit
 * row for each outcome.
 */
using System.Security.Claims;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using BCryptNet = BCrypt.Net.BCrypt;
using RequestSecurity = EnlaceComercialPro.Security.RequestSecurity;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// Segundo paso del login con TOTP (RFC 6238, compatible con Google Authenticator)
/// y gestión del 2FA del usuario logueado (activar, desactivar, revocar confianza).
///
/// Flujo del segundo paso:
///   1. GET  /Account/Totp    → vista con input de 6 dígitos + link a backup
///   2. POST /Account/Totp    → valida código o backup:
///      - Si OK → firma cookie con los claims del pre-auth + redirige a preAuthReturn
///      - Si ERROR → cuenta el intento y vuelve a mostrar el form; tras 5 bloquea la cuenta
///
/// TempData guarda el estado del pre-auth:
///   preAuthToken, preAuthClaims, preAuthReturn, preAuthTimestamp, preAuthUserName
/// </summary>
[Route("Account")]
public class AccountTotpController : Controller
{
    /// <summary>
    /// Supplies TOTP and backup-code validation, setup start, confirmation, pending-setup lookup
    /// and deactivation, all keyed by user name.
    /// </summary>
    private readonly ITotp2FAService _totp;
    private readonly IConfiguration _config;
    private readonly EnlaceComercialPro.Services.ActiveSessionService _sessions;

    public AccountTotpController(
        ITotp2FAService totp, IConfiguration config,
        EnlaceComercialPro.Services.ActiveSessionService sessions)
    {
        _totp = totp; _config = config; _sessions = sessions;
    }

    /// <summary>
    /// Records the new session from the rebuilt claims. Without a UserId claim nothing is recorded.
    /// DisplayName falls back to UserName and IdPerfil to "?". Any exception is swallowed, so a
    /// session-registry failure never undoes a login that has already signed in.
    /// </summary>
    private void RegistrarSesionPostAuth(List<Claim> claims)
    {
        try
        {
            var userId = claims.FirstOrDefault(c => c.Type == "UserId")?.Value ?? "";
            if (string.IsNullOrEmpty(userId)) return;
            var userName = claims.FirstOrDefault(c => c.Type == "UserName")?.Value ?? "";
            var displayName = claims.FirstOrDefault(c => c.Type == "DisplayName")?.Value ?? userName;
            var idPerfil = claims.FirstOrDefault(c => c.Type == "IdPerfil")?.Value ?? "?";
            var ip = RequestSecurity.GetClientIp(HttpContext);
            _sessions.RegistrarSesion(userId, userName, displayName, idPerfil, ip);
        }
        catch { }
    }

    /// <summary>
    /// Writes one audit row with the client IP. An empty connection string skips it and any
    /// exception is swallowed, so auditing never changes the outcome of the calling action and can
    /// be called freely before redirects.
    /// </summary>
    private async Task AuditarAsync(string usuario, string accion, string detalle)
    {
        try
        {
            var cs = SqlConn.Normalize(_config.GetConnectionString("EnlaceCentralRalmeTro") ?? "");
            if (string.IsNullOrWhiteSpace(cs)) return;
            var ip = RequestSecurity.GetClientIp(HttpContext);
            using var conn = new SqlConnection(cs);
            await BD.UsuariosSesionAudit.RegistrarAsync(conn, usuario ?? "", accion, detalle, ip);
        }
        catch { }
    }

    // ══════════════════════════════════════════════════════════════════
    // GET /Account/Totp — pantalla step 2 del login
    // ══════════════════════════════════════════════════════════════════
    [HttpGet("Totp")]
    [AllowAnonymous]
    public IActionResult Totp()
    {
        // Sin pre-auth, no hay flujo válido — redirigir al login
        if (!TienePreAuth())
            return Redirect("/Account/Login");
        KeepPreAuth();   // marcar todo para sobrevivir el GET (TempData se borra al leer)
        return View("Totp");
    }

    // ══════════════════════════════════════════════════════════════════
    // POST /Account/Totp — validar código TOTP o backup code
    // ══════════════════════════════════════════════════════════════════
    [HttpPost("Totp")]
    [AllowAnonymous]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("LoginPolicy")]
    public async Task<IActionResult> Totp(string codigo, bool esBackup = false, bool recordar = false)
    {
        // Checks run in a fixed order: pre-auth present, not expired, names matching, account
        // active and unlocked. Only then is an empty code answered with the form, and a live
        // challenge is required before the code itself is checked.
        if (!TienePreAuth()) return Redirect("/Account/Login");
        if (!PreAuthNoExpirado())
        {
            TempData.Clear();
            ViewBag.Error = "La verificación expiró. Volvé a iniciar sesión.";
            return Redirect("/Account/Login");
        }

        // Recover state del TempData
        var usuario         = TempData["preAuthToken"]  as string ?? "";
        // Indexer reads mark these keys for deletion at the end of the request, which is why every
        // retry path below calls KeepPreAuth. preAuthUserName is only peeked, so it stays either
        // way.
        var preAuthClaims   = TempData["preAuthClaims"] as string ?? "[]";
        var preAuthReturn   = TempData["preAuthReturn"] as string ?? "/Inicio";
        var preAuthUserName = TempData.Peek("preAuthUserName") as string ?? "";

        // The login name is stored twice in the pre-auth state; a mismatch means that state is
        // inconsistent, so the flow restarts with an audit entry.
        if (preAuthUserName != usuario)
        {
            await AuditarAsync(usuario, "LOGIN_2FA_RECHAZADO", "Pre-autenticación inconsistente");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // ── Enforcement de bloqueo de cuenta durante el segundo factor ──
        var estado = await LeerEstadoCuentaAsync(usuario);
        // The account is re-read at this step, so a lock or deactivation applied after the
        // password step still stops the login. A failed read returns inactive, which lands here
        // too.
        if (!estado.activo || estado.bloqueado)
        {
            PreAuthIntentos.Limpiar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_RECHAZADO",
                estado.bloqueado ? "Intento 2FA sobre cuenta bloqueada" : "Intento 2FA sobre cuenta inactiva");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // An empty code is not counted as a failed attempt; the form is shown again with the
        // pre-auth kept.
        if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(codigo))
        {
            ViewBag.Error = "Debe ingresar el código.";
            KeepPreAuth();
            return View("Totp");
        }

        // One open connection serves the challenge lookup, failure count, invalidation and
        // completion below, and it is disposed when the action returns.
        using var conn = new SqlConnection(ConexionZalsazo());
        await conn.OpenAsync();

        // El desafío 2FA abierto en el step 1 debe seguir vigente
        var desafioId = await BD.Login2FA.ObtenerDesafioAsync(conn, usuario);
        // A challenge id of zero or less means none was found for the user; an expired challenge
        // is handled the same way.
        if (desafioId <= 0 || !await BD.Login2FA.DesafioVigenteAsync(conn, desafioId))
        {
            PreAuthIntentos.Limpiar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_DENEGADO", "Desafío 2FA inexistente o vencido");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Validar código (TOTP o backup)
        bool codigoOK = esBackup
            ? await _totp.ValidarBackupAsync(usuario, codigo.Trim())
            : await _totp.ValidarCodigoAsync(usuario, codigo.Trim());

        // The esBackup form flag chooses between the backup-code and TOTP checks, and the code is
        // trimmed so pasted whitespace does not fail it.
        if (!codigoOK)
        {
            // Incrementa intentos y devuelve error
            var (_, bloqueadaBD) = await BD.Login2FA.RegistrarFalloAsync(conn, desafioId);
            // Two counters decide the lock: the per-challenge count in the database, which reports
            // bloqueadaBD, and PreAuthIntentos for the user name. The audit text caps the shown
            // number at 5.
            var intentos = PreAuthIntentos.Registrar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_FALLIDO",
                $"Código {(esBackup ? "backup" : "TOTP")} incorrecto (oportunidad {Math.Min(intentos, 5)})");

            // Example: after four wrong codes intentos is 4 and the form returns. The fifth makes
            // it 5, so the account is blocked, both counters are reset and the user goes back to
            // the login page. bloqueadaBD alone can take this path earlier.
            if (intentos >= 5 || bloqueadaBD)
            {
                PreAuthIntentos.Limpiar(preAuthUserName);
                await BloquearCuentaAsync(usuario);
                LoginIntentos.Limpiar(usuario);
                await AuditarAsync(usuario, "LOGIN_2FA_DENEGADO", "Cuenta bloqueada por intentos 2FA fallidos");
                TempData.Clear();
                ViewBag.Error = "Cuenta bloqueada por demasiados intentos. Contacta al administrador.";
                return Redirect("/Account/Login");
            }

            // Below the limit the view is rendered directly rather than redirected, so
            // ViewBag.Error reaches the form and KeepPreAuth keeps the state for the next POST.
            ViewBag.Error = esBackup ? "Código de respaldo incorrecto." : "Código incorrecto.";
            KeepPreAuth();
            return View("Totp");
        }

        await AuditarAsync(usuario, "LOGIN_2FA",
            $"Login OK con {(esBackup ? "backup code" : "TOTP")}.");

        // Reconstruir la identidad desde los pre-auth claims
        var claimsList = System.Text.Json.JsonSerializer.Deserialize<List<string[]>>(preAuthClaims) ?? new();
        // preAuthClaims is a JSON array of two-string pairs, e.g.
        // [["UserId","42"],["IdEmpresa","7"]]; entries of any other length are dropped instead of
        // failing the login.
        var claims = claimsList.Where(c => c.Length == 2).Select(c => new Claim(c[0], c[1])).ToList();

        // La sesión del step 1 debe seguir siendo la vigente de la cuenta
        var stampClaim = claims.FirstOrDefault(c => c.Type == "SecurityStamp")?.Value ?? "";
        // The SecurityStamp claim captured at the password step must equal the current stored
        // stamp, compared ordinally. If the account has no stamp the check is skipped. If the
        // stamp changed meanwhile, the challenge is invalidated and the login restarts.
        if (!string.IsNullOrEmpty(estado.securityStamp)
            && !string.Equals(stampClaim, estado.securityStamp, StringComparison.Ordinal))
        {
            await BD.Login2FA.InvalidarDesafioAsync(conn, desafioId);
            PreAuthIntentos.Limpiar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_RECHAZADO", "Sesión invalidada durante la verificación 2FA");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Company selection: IdEmpresa wins, otherwise the first non-empty entry of the
        // comma-separated Empresas claim is used, so "7,12" gives "7" and ",,3" gives "3".
        var empresa = claims.FirstOrDefault(c => c.Type == "IdEmpresa")?.Value;
        if (string.IsNullOrWhiteSpace(empresa))
            empresa = (claims.FirstOrDefault(c => c.Type == "Empresas")?.Value ?? "")
                .Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault();

        // A user with no company may continue only when the password step set preAuthSinEmpresa to
        // "1"; any other missing-company case invalidates the challenge and ends the flow.
        bool sinEmpresa = string.IsNullOrWhiteSpace(empresa)
                          && TempData.Peek("preAuthSinEmpresa") as string == "1";
        if (string.IsNullOrWhiteSpace(empresa) && !sinEmpresa)
        {
            await BD.Login2FA.InvalidarDesafioAsync(conn, desafioId);
            PreAuthIntentos.Limpiar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_SIN_EMPRESA", "Usuario sin empresa asignada");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // ── Éxito: cerrar el desafío y completar el login ──
        await BD.Login2FA.CompletarDesafioAsync(conn, desafioId);
        // Both the 2FA and the password-attempt counters are reset only after the challenge is
        // closed as completed.
        PreAuthIntentos.Limpiar(preAuthUserName);
        LoginIntentos.Limpiar(usuario);

        // The identity carries the rebuilt claims unchanged, with Bearer as both the
        // authentication type and the sign-in scheme.
        var identity = new ClaimsIdentity(claims, "Bearer");
        await HttpContext.SignInAsync("Bearer", new ClaimsPrincipal(identity));
        RegistrarSesionPostAuth(claims);

        // The trust cookie carries the chosen company for 8 hours, HttpOnly and SameSite=Strict,
        // and is Secure only when the request came over HTTPS. A user without a company has any
        // earlier one deleted instead.
        if (sinEmpresa)
        {
            Response.Cookies.Delete("enlace_2fa_trust", new CookieOptions { Path = "/" });
        }
        else
        {
            Response.Cookies.Append("enlace_2fa_trust", empresa, new CookieOptions
            {
                HttpOnly = true, Secure = Request.IsHttps, SameSite = SameSiteMode.Strict,
                Expires = DateTimeOffset.UtcNow.AddHours(8), IsEssential = true, Path = "/"
            });
        }

        // ── Si se eligió "Recordar este dispositivo", registrar la confianza ──
        var diasRecordar = ZALSAZO.Config.LoginSeguridadConfig.DiasRecordar(_config);
        // Remembering a device needs both the checkbox and a positive DiasRecordar, so a setting
        // of 0 turns the feature off. The device row is written only when ObtenerIdUsuarioAsync
        // returns an id.
        if (recordar && diasRecordar > 0)
        {
            var idUsuario = await BD.UsuariosSeguridad.ObtenerIdUsuarioAsync(ConexionZalsazo(), usuario);
            if (!string.IsNullOrEmpty(idUsuario))
                await BD.Login2FA.RecordarDispositivoAsync(ConexionZalsazo(), HttpContext, usuario, idUsuario,
                    diasRecordar, RequestSecurity.GetClientIp(HttpContext));
            await AuditarAsync(usuario, "2FA_RECORDAR_DISPOSITIVO",
                $"Dispositivo recordado por {diasRecordar} días");
        }

        // Clearing TempData ends the pre-auth; a later GET of /Account/Totp finds none and
        // redirects to the login page.
        TempData.Clear();
        return Redirect(preAuthReturn);
    }

    // ══════════════════════════════════════════════════════════════════
    // Helpers
    // ══════════════════════════════════════════════════════════════════
    private string ConexionZalsazo()
    {
        // Every database call in the controller uses this normalized connection string; an unset
        // one becomes an empty string.
        return SqlConn.Normalize(_config.GetConnectionString("EnlaceCentralRalmeTro") ?? "");
    }

    /// <summary>Lee el estado actual de la cuenta: (activo, bloqueado, securityStamp).</summary>
    private async Task<(bool activo, bool bloqueado, string securityStamp)> LeerEstadoCuentaAsync(string usuario)
    {
        // Any failure, including a missing account, yields (false, false, empty stamp), which
        // callers treat as inactive. An account counts as blocked only while BloqueadoHasta is
        // later than UtcNow, so a lock that has expired reads as unblocked.
        try
        {
            using var conn = new SqlConnection(ConexionZalsazo());
            var est = await BD.LoginServicio.LeerEstadoCuentaAsync(conn, usuario);
            if (est == null) return (false, false, "");
            var bloqueado = est.BloqueadoHasta.HasValue && est.BloqueadoHasta.Value > DateTime.UtcNow;
            return (est.Activo, bloqueado, est.SecurityStamp ?? "");
        }
        catch { return (false, false, ""); }
    }

    /// <summary>
    /// Errors are swallowed; callers redirect to the login page whether or not the lock was stored.
    /// </summary>
    private async Task BloquearCuentaAsync(string usuario)
    {
        try
        {
            using var conn = new SqlConnection(ConexionZalsazo());
            await BD.LoginServicio.BloquearAsync(conn, usuario);
        }
        catch { }
    }

    /// <summary>
    /// Only hashes starting with "$2", the bcrypt prefix, are verified. A null hash, another format
    /// or a database error returns false, so the setup confirmation is refused.
    /// </summary>
    private async Task<bool> VerificarPasswordAsync(string usuario, string password)
    {
        try
        {
            using var conn = new SqlConnection(ConexionZalsazo());
            var hash = await BD.UsuariosSeguridad.ObtenerPasswordHashAsync(conn, usuario);
            return hash != null && hash.StartsWith("$2") && BCryptNet.Verify(password, hash);
        }
        catch { return false; }
    }

    /// <summary>
    /// Re-marks the five pre-auth keys to survive the current request after the indexer read them;
    /// every path that returns to a form must call it.
    /// </summary>
    private void KeepPreAuth()
    {
        TempData.Keep("preAuthToken"); TempData.Keep("preAuthClaims");
        TempData.Keep("preAuthReturn"); TempData.Keep("preAuthTimestamp");
        TempData.Keep("preAuthUserName");
    }

    // Verifica si TempData tiene preAuth activo (no consume).
    private bool TienePreAuth() =>
        TempData.Peek("preAuthToken") != null && TempData.Peek("preAuthClaims") != null;

    /// <summary>
    /// Peek del TempData preAuthTimestamp y verifica si NO expiró.
    /// Retorna true si el pre-auth sigue válido.
    /// </summary>
    private bool PreAuthNoExpirado()
    {
        // The timestamp may arrive as a DateTime or as a string. A Local DateTime is converted to
        // UTC and any other kind is used as is, while a string is parsed with round-trip kind. A
        // missing or unparsable value counts as expired.
        var tick = TempData.Peek("preAuthTimestamp");
        DateTime ts;
        if (tick is DateTime dt)
            ts = dt.Kind == DateTimeKind.Local ? dt.ToUniversalTime() : dt;
        else if (tick is string s && DateTime.TryParse(s, null, System.Globalization.DateTimeStyles.RoundtripKind, out var d))
            ts = d;
        else
            return false;

        // Example: with a limit of 10 minutes, a timestamp 9.5 minutes old passes and one 10.5
        // minutes old fails. The same TtlEnrollForzadoMinutes limit governs both the code step and
        // forced enrollment.
        var elapsed = (DateTime.UtcNow - ts).TotalMinutes;
        return elapsed <= ZALSAZO.Config.LoginSeguridadConfig.TtlEnrollForzadoMinutes;
    }

    // ══════════════════════════════════════════════════════════════════
    // Enroll forzado: el usuario en pre-auth sin TOTP activo lo configura
    // antes de completar el login.
    // ══════════════════════════════════════════════════════════════════
    [HttpGet("Totp/EnrollForzado")]
    [AllowAnonymous]
    public async Task<IActionResult> EnrollForzado()
    {
        // Forced enrollment for a pre-authenticated user without active TOTP. It repeats the
        // pre-auth, expiry and name checks of the code step, but account state is only checked on
        // confirmation.
        if (!TienePreAuth())
            return Redirect("/Account/Login");
        if (!PreAuthNoExpirado())
        {
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Kept first, so the state survives this GET whichever branch returns; the name check
        // below only peeks.
        KeepPreAuth();
        var usuario = TempData.Peek("preAuthToken") as string ?? "";
        if (TempData.Peek("preAuthUserName") as string != usuario)
        {
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Si ya está habilitado TOTP, no debería llegar acá
        if (await _totp.EstaHabilitadoAsync(usuario))
            return Redirect("/Account/Totp");

        // Reutilizar setup pendiente si hay, sino crear uno nuevo
        var pendiente = await _totp.ObtenerSetupPendienteAsync(usuario, "Enlace ZALSAZO");
        // A pending setup is reused so a QR code already scanned stays valid; only a fresh
        // IniciarSetupAsync returns backup codes for the view.
        string secret, uri;
        string[] backupSin;
        if (pendiente.HasValue)
        {
            secret = pendiente.Value.secreto; uri = pendiente.Value.uri;
            backupSin = Array.Empty<string>(); // ya se mostraron antes
        }
        else
        {
            (secret, uri, backupSin) = await _totp.IniciarSetupAsync(usuario, "Enlace ZALSAZO");
        }

        // QR en base64 PNG inline
        using var qrGen  = new QRCoder.QRCodeGenerator();
        // ECC level Q lets roughly a quarter of the symbol be damaged and still scan.
        // GetGraphic(8) draws 8 pixels per module, and the PNG is embedded as base64 in the page.
        using var qrData = qrGen.CreateQrCode(uri, QRCoder.QRCodeGenerator.ECCLevel.Q);
        using var qrPng  = new QRCoder.PngByteQRCode(qrData);
        var qrBase64 = Convert.ToBase64String(qrPng.GetGraphic(8));

        ViewBag.UserName = usuario;
        ViewBag.Secreto  = secret;
        ViewBag.QRBase64 = qrBase64;
        ViewBag.Backup   = backupSin;
        // Error2fa is set by a failed EnrollForzadoConfirm, which redirects back here instead of
        // rendering a view.
        ViewBag.Error2fa = TempData["Error2fa"] as string;

        return View("EnrollForzado");
    }

    [HttpPost("Totp/EnrollForzado/Confirm")]
    [AllowAnonymous]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("LoginPolicy")]
    public async Task<IActionResult> EnrollForzadoConfirm(string codigo)
    {
        // Confirms forced enrollment and completes the login. Unlike the code step, a wrong code
        // is counted only in PreAuthIntentos, and the 2FA challenge is closed at the end on a
        // best-effort basis.
        if (!TienePreAuth()) return Redirect("/Account/Login");
        if (!PreAuthNoExpirado())
        {
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        var usuario         = TempData["preAuthToken"]  as string ?? "";
        var preAuthClaims   = TempData["preAuthClaims"] as string ?? "[]";
        var preAuthReturn   = TempData["preAuthReturn"] as string ?? "/Inicio";
        var preAuthUserName = TempData.Peek("preAuthUserName") as string ?? "";

        if (preAuthUserName != usuario) { TempData.Clear(); return Redirect("/Account/Login"); }

        var estado = await LeerEstadoCuentaAsync(usuario);
        // Claims are parsed before the account check because the SecurityStamp pair is needed for
        // it.
        var claimsList = System.Text.Json.JsonSerializer.Deserialize<List<string[]>>(preAuthClaims) ?? new();
        var stampPre = claimsList
            .Where(c => c.Length == 2 && c[0] == "SecurityStamp")
            .Select(c => c[1])
            .FirstOrDefault() ?? "";

        // Single gate: the account must be active, unblocked and, when it has a stamp, still carry
        // the stamp captured at the password step; any miss restarts the login.
        if (!(estado.activo && !estado.bloqueado
              && (string.IsNullOrEmpty(estado.securityStamp)
                  || string.Equals(stampPre, estado.securityStamp, StringComparison.Ordinal))))
        {
            PreAuthIntentos.Limpiar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_RECHAZADO",
                "Enroll forzado sobre cuenta inactiva, bloqueada o con sesión invalidada");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Errors here go through TempData and a redirect to the GET action, which reads Error2fa
        // and keeps the pre-auth again.
        if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(codigo))
        {
            TempData["Error2fa"] = "Ingresá el código que muestra tu app.";
            KeepPreAuth();
            return Redirect("/Account/Totp/EnrollForzado");
        }

        // Confirmar el setup pendiente con el código que el usuario acaba de
        // escanear en su Google Authenticator
        var confirmado = await _totp.ConfirmarSetupAsync(usuario, codigo.Trim());
        // A true result marks the enrollment as done; from then on EnrollForzado sends this user
        // to /Account/Totp instead.
        if (!confirmado)
        {
            var intentos = PreAuthIntentos.Registrar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_ENROLL_FALLIDO",
                $"Código TOTP enroll forzado incorrecto (oportunidad {Math.Min(intentos, 5)})");
            // Same limit of five as the code step: the fifth wrong code blocks the account, resets
            // both counters and ends the pre-auth.
            if (intentos >= 5)
            {
                PreAuthIntentos.Limpiar(preAuthUserName);
                await BloquearCuentaAsync(usuario);
                LoginIntentos.Limpiar(usuario);
                TempData.Clear();
                return Redirect("/Account/Login");
            }
            TempData["Error2fa"] = "Código incorrecto. Intentá nuevamente.";
            KeepPreAuth();
            return Redirect("/Account/Totp/EnrollForzado");
        }

        // OK — enrolado: completar login
        await AuditarAsync(usuario, "LOGIN_2FA_ENROLL", "TOTP enrolado en login forzado");
        PreAuthIntentos.Limpiar(preAuthUserName);
        LoginIntentos.Limpiar(usuario);

        // Same claim rebuild and company rules as the code step, but here a missing company only
        // audits and restarts the login.
        var claims = claimsList.Where(c => c.Length == 2).Select(c => new Claim(c[0], c[1])).ToList();

        var empresa = claims.FirstOrDefault(c => c.Type == "IdEmpresa")?.Value;
        if (string.IsNullOrWhiteSpace(empresa))
            empresa = (claims.FirstOrDefault(c => c.Type == "Empresas")?.Value ?? "")
                .Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault();

        bool sinEmpresa = string.IsNullOrWhiteSpace(empresa)
                          && TempData.Peek("preAuthSinEmpresa") as string == "1";
        if (string.IsNullOrWhiteSpace(empresa) && !sinEmpresa)
        {
            await AuditarAsync(usuario, "LOGIN_2FA_SIN_EMPRESA", "Usuario sin empresa asignada");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Closing the challenge is wrapped in a catch, so a database error here does not stop the
        // sign-in that follows.
        try
        {
            using var conn = new SqlConnection(ConexionZalsazo());
            await conn.OpenAsync();
            var desafioId = await BD.Login2FA.ObtenerDesafioAsync(conn, usuario);
            if (desafioId > 0)
                await BD.Login2FA.CompletarDesafioAsync(conn, desafioId);
        }
        catch { }

        var identity = new ClaimsIdentity(claims, "Bearer");
        await HttpContext.SignInAsync("Bearer", new ClaimsPrincipal(identity));
        RegistrarSesionPostAuth(claims);

        // Trust cookie handling matches the code step; this path offers no remember-device option.
        if (sinEmpresa)
        {
            Response.Cookies.Delete("enlace_2fa_trust", new CookieOptions { Path = "/" });
        }
        else
        {
            Response.Cookies.Append("enlace_2fa_trust", empresa, new CookieOptions
            {
                HttpOnly = true, Secure = Request.IsHttps, SameSite = SameSiteMode.Strict,
                Expires = DateTimeOffset.UtcNow.AddHours(8), IsEssential = true, Path = "/"
            });
        }

        TempData.Clear();
        return Redirect(preAuthReturn);
    }

    // ══════════════════════════════════════════════════════════════════
    // GET /Account/Security — página de seguridad del usuario
    // ══════════════════════════════════════════════════════════════════
    [HttpGet("Security")]
    [Authorize]
    public async Task<IActionResult> Security()
    {
        // Builds the security page from the current identity name: TOTP status, stored attempt
        // data, the remember-days setting and any message left in TempData by the actions below.
        var userName = User.Identity?.Name ?? "";

        ViewBag.UserName     = userName;
        ViewBag.TotpActivo   = await _totp.EstaHabilitadoAsync(userName);
        ViewBag.Intentos     = await BD.Login2FA.ObtenerIntentosAsync(ConexionZalsazo(), userName);
        ViewBag.DiasRecordar = ZALSAZO.Config.LoginSeguridadConfig.DiasRecordar(_config);
        ViewBag.Ok2fa        = TempData["Ok2fa"] as string;
        ViewBag.Error2fa     = TempData["Error2fa"] as string;
        return View("Security");
    }

    // ══════════════════════════════════════════════════════════════════
    // GET /Account/Totp/Setup — activar TOTP
    // ══════════════════════════════════════════════════════════════════
    [HttpGet("Totp/Setup")]
    [Authorize]
    public async Task<IActionResult> SetupGet()
    {
        // Reading RegenerarSetup through the indexer consumes it, so one reset forces one new
        // secret and later visits reuse the pending one again.
        var regenerar = TempData["RegenerarSetup"] != null;
        var userName = User.Identity?.Name ?? "";
        if (await _totp.EstaHabilitadoAsync(userName))
        {
            TempData["Error2fa"] = "El 2FA ya está activo. Si querés reconfigurar, deshabilitalo primero.";
            return Redirect("/Account/Security");
        }

        // Reutilizar pendiente si ya hay uno sin confirmar (evita invalidar QR),
        // salvo que se haya pedido regenerarlo
        bool reusado = false;
        (string secreto, string uri)? pendiente = regenerar
            ? null
            : await _totp.ObtenerSetupPendienteAsync(userName, "Enlace ZALSAZO");

        // When a pending setup is reused the view gets no backup codes and SetupPendiente is true.
        string secret, uri;
        string[] backupSin;
        if (pendiente.HasValue)
        {
            secret = pendiente.Value.secreto;
            uri    = pendiente.Value.uri;
            backupSin = Array.Empty<string>(); // ya se mostraron anteriormente
            reusado = true;
        }
        else
        {
            (secret, uri, backupSin) = await _totp.IniciarSetupAsync(userName, "Enlace ZALSAZO");
        }

        // Generar QR en base64 PNG
        using var gen = new QRCoder.QRCodeGenerator();
        using var qrData = gen.CreateQrCode(uri, QRCoder.QRCodeGenerator.ECCLevel.Q);
        using var qrPng  = new QRCoder.PngByteQRCode(qrData);
        var pngBytes = qrPng.GetGraphic(8);
        var base64   = Convert.ToBase64String(pngBytes);

        ViewBag.UserName       = userName;
        ViewBag.Secreto        = secret;
        ViewBag.QRBase64       = base64;
        ViewBag.Backup         = backupSin;
        ViewBag.SetupPendiente = reusado;
        ViewBag.Error2fa       = TempData["Error2fa"] as string;

        return View("Setup");
    }

    // POST /Account/Totp/Setup/Reset — descarta el setup pendiente y genera uno nuevo
    [HttpPost("Totp/Setup/Reset")]
    [Authorize]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetupReset()
    {
        // Only a signed-in user without active TOTP can ask for a new secret; the flag set here is
        // read once by SetupGet.
        var userName = User.Identity?.Name ?? "";
        if (string.IsNullOrEmpty(userName) || await _totp.EstaHabilitadoAsync(userName))
            return Redirect("/Account/Security");
        TempData["RegenerarSetup"] = "1";
        return Redirect("/Account/Totp/Setup");
    }

    // ══════════════════════════════════════════════════════════════════
    // POST /Account/Totp/Setup/Confirm — confirmar setup con código
    // ══════════════════════════════════════════════════════════════════
    [HttpPost("Totp/Setup/Confirm")]
    [Authorize]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("LoginPolicy")]
    public async Task<IActionResult> SetupConfirm(string codigo, string? password)
    {
        // Activation needs both the current password and a valid code. The password is checked
        // first, and a wrong one is audited and returns to the setup page before the code is
        // looked at.
        var userName = User.Identity?.Name ?? "";
        if (string.IsNullOrWhiteSpace(codigo))
        {
            TempData["Error2fa"] = "Debe ingresar el código de 6 dígitos.";
            return Redirect("/Account/Totp/Setup");
        }

        // ── Verificar password antes de confirmar ──────────────────────
        if (string.IsNullOrEmpty(password) || !await VerificarPasswordAsync(userName, password))
        {
            await AuditarAsync(userName, "2FA_SETUP_PASSWORD", "Password incorrecta al confirmar setup");
            TempData["Error2fa"] = "Password incorrecta. El código de acceso requiere tu password actual.";
            return Redirect("/Account/Totp/Setup");
        }

        // A true result is treated as activation: it is audited as 2FA_SETUP and reported on the
        // security page.
        var ok = await _totp.ConfirmarSetupAsync(userName, codigo.Trim());
        if (ok)
        {
            await AuditarAsync(userName, "2FA_SETUP", "TOTP activado exitosamente");
            TempData["Ok2fa"] = "2FA activado correctamente. Guarda tus códigos de respaldo en un lugar seguro.";
            return Redirect("/Account/Security");
        }

        await AuditarAsync(userName, "2FA_SETUP_FALLIDO", "Código incorrecto en setup — no se activó");
        TempData["Error2fa"] = "El código no es válido. Intenta nuevamente.";
        return Redirect("/Account/Totp/Setup");
    }

    // ══════════════════════════════════════════════════════════════════
    // POST /Account/Totp/Disable — desactivar TOTP
    // ══════════════════════════════════════════════════════════════════
    [HttpPost("Totp/Disable")]
    [Authorize]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("LoginPolicy")]
    public async Task<IActionResult> Disable(string codigo)
    {
        // Disabling is allowed only with a current authenticator code; backup codes are not
        // accepted, because only ValidarCodigoAsync is called.
        var userName = User.Identity?.Name ?? "";
        if (!await _totp.EstaHabilitadoAsync(userName))
            return Redirect("/Account/Security");

        // Requiere un código válido actual para deshabilitar
        if (string.IsNullOrWhiteSpace(codigo) || !await _totp.ValidarCodigoAsync(userName, codigo.Trim()))
        {
            await AuditarAsync(userName, "2FA_DESACTIVAR_FALLIDO", "Código incorrecto al deshabilitar 2FA");
            TempData["Error2fa"] = "Código incorrecto. No se puede deshabilitar.";
            return Redirect("/Account/Security");
        }

        await _totp.DesactivarAsync(userName);
        // Los dispositivos de confianza dejan de valer al desactivar
        await BD.Login2FA.RevocarConfianzaAsync(ConexionZalsazo(), userName);
        await AuditarAsync(userName, "2FA_DESACTIVAR", "TOTP desactivado");
        TempData["Ok2fa"] = "2FA desactivado. Tu cuenta ya no requiere código adicional al iniciar sesión.";
        return Redirect("/Account/Security");
    }

    // ══════════════════════════════════════════════════════════════════
    // POST /Account/Totp/Confianza/Revocar — eliminar dispositivos de confianza
    // ══════════════════════════════════════════════════════════════════
    [HttpPost("Totp/Confianza/Revocar")]
    [Authorize]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> RevocarConfianza()
    {
        // Revokes only the rows for the signed-in name, and the returned count chooses the message
        // shown afterwards.
        var userName = User.Identity?.Name ?? "";
        // Solo revoca la confianza del usuario actual
        var revocados = await BD.Login2FA.RevocarConfianzaAsync(ConexionZalsazo(), userName);

        // The cookie is deleted under the name from TrustCookie.Nombre with path /Account; a
        // browser drops a cookie only when name and path match how it was set.
        Response.Cookies.Delete(TrustCookie.Nombre(userName), new CookieOptions
        {
            Path = "/Account", Secure = true, SameSite = SameSiteMode.Strict
        });
        await AuditarAsync(userName, "2FA_REVOCAR_CONFIANZA",
            $"Confianza revocada: {revocados} dispositivo(s) eliminado(s)");
        // Revoking zero rows still counts as success, with a message saying the device had no
        // trust recorded.
        TempData["Ok2fa"] = revocados > 0
            ? $"Se eliminó la confianza de {revocados} dispositivo(s). Deberás ingresar el código 2FA en el próximo login."
            : "Este dispositivo ya no tenía confianza registrada.";
        return Redirect("/Account/Security");
    }
}
