/*
 * Forced TOTP enrolment at sign-in (GET /Account/Totp/EnrollForzado and its Confirm), where the
 * module's sign-in sends a pre-authenticated user who must have 2FA and has none yet. Carried from
 * the module copy (Modulos/Plataforma/Controllers/AccountTotpController.cs), which stays out of the
 * build because its code step needs a 2FA-challenge store whose tables appear in no file. Joined to
 * this copy: the account state, lock and security-log rows go through CuentaTotpDatos (dbo.Usuario,
 * dbo.BitacoraSeguridad) on the central connection; the sign-in uses this copy's cookie scheme (the
 * program registers no "Bearer" scheme); the pre-auth window is this copy's 5 minutes (the module's
 * TtlEnrollForzadoMinutes is not in the source); there is no challenge to close and the password
 * counter is the database one the sign-in already cleared, so those two calls are not carried.
 */
using System.Security.Claims;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers.Crm;

public partial class AccountTotpController
{
    /// <summary>
    /// The window is inclusive, because PreAuthNoExpirado compares with &lt;=. A timestamp exactly
    /// 5.0 minutes old still passes.
    /// </summary>
    private const int TtlEnrollForzadoMinutes = 5;

    [HttpGet("Totp/EnrollForzado")]
    [AllowAnonymous]
    public async Task<IActionResult> EnrollForzado()
    {
        // Presence is checked before age. An expired pre-auth clears all TempData, so a stale
        // sign-in cannot be resumed later.
        if (!TienePreAuth())
            return Redirect("/Account/Login");
        if (!PreAuthNoExpirado())
        {
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Retains the pre-auth keys for the next request, so the Confirm post still finds them
        // after this page renders.
        KeepPreAuth();
        var usuario = TempData.Peek("preAuthToken") as string ?? "";
        // preAuthToken carries the user name and must equal preAuthUserName. If either key is
        // missing, the comparison of empty string against null fails and the user goes back to
        // sign-in.
        if (TempData.Peek("preAuthUserName") as string != usuario)
        {
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // Si ya está habilitado TOTP, no debería llegar acá
        if (await _totp.EstaHabilitadoAsync(usuario))
            return Redirect("/Account/Totp");

        // Reutilizar setup pendiente si hay, sino crear uno nuevo
        (string secreto, string uri)? pendiente = await _totp.ObtenerSetupPendienteAsync(usuario, "Enlace ZALSAZO");
        string secret, uri;
        string[] backupSin;
        // A reused pending setup sends an empty backup list to the view. Only a fresh
        // IniciarSetupAsync supplies backup codes.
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
        // ECC level Q sets the error-correction level, and GetGraphic(8) renders 8 pixels per QR
        // module.
        using var qrData = qrGen.CreateQrCode(uri, QRCoder.QRCodeGenerator.ECCLevel.Q);
        using var qrPng  = new QRCoder.PngByteQRCode(qrData);
        var qrBase64 = Convert.ToBase64String(qrPng.GetGraphic(8));

        ViewBag.UserName = usuario;
        ViewBag.Secreto  = secret;
        ViewBag.QRBase64 = qrBase64;
        ViewBag.Backup   = backupSin;
        // Reading Error2fa through the indexer marks it for removal, so an error message shows on
        // one render only.
        ViewBag.Error2fa = TempData["Error2fa"] as string;

        return View("~/Views/Account/EnrollForzado.cshtml");
    }

    [HttpPost("Totp/EnrollForzado/Confirm")]
    [AllowAnonymous]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("LoginPolicy")]
    public async Task<IActionResult> EnrollForzadoConfirm(string codigo)
    {
        // The Confirm post repeats the same presence and expiry checks as the GET.
        if (!TienePreAuth()) return Redirect("/Account/Login");
        if (!PreAuthNoExpirado())
        {
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // These indexer reads mark the keys for removal at the end of the request. Every path that
        // returns to the form calls KeepPreAuth to retain them.
        var usuario         = TempData["preAuthToken"]  as string ?? "";
        var preAuthClaims   = TempData["preAuthClaims"] as string ?? "[]";
        var preAuthReturn   = TempData["preAuthReturn"] as string ?? "/Inicio";
        var preAuthUserName = TempData.Peek("preAuthUserName") as string ?? "";

        if (preAuthUserName != usuario) { TempData.Clear(); return Redirect("/Account/Login"); }

        var estado = await LeerEstadoCuentaAsync(usuario);
        // Claims arrive as a JSON array of pairs. For example,
        // [["UserId","7"],["SecurityStamp","abc"]] gives stampPre "abc". Entries without exactly
        // two items are ignored.
        var claimsList = System.Text.Json.JsonSerializer.Deserialize<List<string[]>>(preAuthClaims) ?? new();
        var stampPre = claimsList
            .Where(c => c.Length == 2 && c[0] == "SecurityStamp")
            .Select(c => c[1])
            .FirstOrDefault() ?? "";

        // Rejects an inactive or locked account, or a stamp that changed since pre-auth. An empty
        // stored stamp skips the stamp test. A failed state read returns activo false, so it also
        // rejects.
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

        // An empty code does not count as a failed attempt.
        if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(codigo))
        {
            TempData["Error2fa"] = "Ingresá el código que muestra tu app.";
            KeepPreAuth();
            return Redirect("/Account/Totp/EnrollForzado");
        }

        // Confirmar el setup pendiente con el código que el usuario acaba de
        // escanear en su Google Authenticator
        var confirmado = await _totp.ConfirmarSetupAsync(usuario, codigo.Trim());
        if (!confirmado)
        {
            // Failures are counted per preAuthUserName. For example, intentos 3 logs "oportunidad
            // 3" and returns to the form. Intentos 5 clears the counter, locks the account and
            // ends the pre-auth.
            var intentos = PreAuthIntentos.Registrar(preAuthUserName);
            await AuditarAsync(usuario, "LOGIN_2FA_ENROLL_FALLIDO",
                $"Código TOTP enroll forzado incorrecto (oportunidad {Math.Min(intentos, 5)})");
            if (intentos >= 5)
            {
                PreAuthIntentos.Limpiar(preAuthUserName);
                await BloquearCuentaAsync(usuario);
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

        // Only two-item entries become claims, matching the stamp lookup above.
        var claims = claimsList.Where(c => c.Length == 2).Select(c => new Claim(c[0], c[1])).ToList();

        // The IdEmpresa claim comes first. Otherwise the code takes the first non-empty entry of
        // the comma-separated Empresas claim, so ",12,15" yields "12".
        var empresa = claims.FirstOrDefault(c => c.Type == "IdEmpresa")?.Value;
        if (string.IsNullOrWhiteSpace(empresa))
            empresa = (claims.FirstOrDefault(c => c.Type == "Empresas")?.Value ?? "")
                .Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault();

        // Signing in without a company is allowed only when the pre-auth stored preAuthSinEmpresa
        // as "1". Otherwise the login is refused and audited.
        bool sinEmpresa = string.IsNullOrWhiteSpace(empresa)
                          && TempData.Peek("preAuthSinEmpresa") as string == "1";
        if (string.IsNullOrWhiteSpace(empresa) && !sinEmpresa)
        {
            await AuditarAsync(usuario, "LOGIN_2FA_SIN_EMPRESA", "Usuario sin empresa asignada");
            TempData.Clear();
            return Redirect("/Account/Login");
        }

        // The cookie sign-in happens first. RegistrarSesionPostAuth swallows its own errors, so a
        // failed session registration leaves the login in place.
        var identity = new ClaimsIdentity(claims, CookieAuthenticationDefaults.AuthenticationScheme);
        await HttpContext.SignInAsync(CookieAuthenticationDefaults.AuthenticationScheme, new ClaimsPrincipal(identity));
        RegistrarSesionPostAuth(claims);

        if (sinEmpresa)
        {
            // Without a company, any earlier trust cookie is removed. With one, the company id is
            // stored for 8 hours and marked Secure only when the request is HTTPS.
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
        // preAuthReturn falls back to "/Inicio" when the key is absent.
        return Redirect(preAuthReturn);
    }

    private void RegistrarSesionPostAuth(List<Claim> claims)
    {
        try
        {
            // Without a UserId claim no session is recorded. DisplayName falls back to UserName,
            // and IdPerfil falls back to "?".
            var userId = claims.FirstOrDefault(c => c.Type == "UserId")?.Value ?? "";
            if (string.IsNullOrEmpty(userId)) return;
            var userName = claims.FirstOrDefault(c => c.Type == "UserName")?.Value ?? "";
            var displayName = claims.FirstOrDefault(c => c.Type == "DisplayName")?.Value ?? userName;
            var idPerfil = claims.FirstOrDefault(c => c.Type == "IdPerfil")?.Value ?? "?";
            var ip = HttpContext.GetClientIpAddress();
            HttpContext.RequestServices.GetRequiredService<ActiveSessionService>().RegistrarSesion(userId, userName, displayName, idPerfil, ip);
        }
        catch { }
    }

    private async Task AuditarAsync(string usuario, string accion, string detalle)
    {
        try
        {
            // An empty central connection string skips the audit. Any error is swallowed, so
            // auditing never interrupts sign-in.
            var cs = ConexionZalsazo();
            if (string.IsNullOrWhiteSpace(cs)) return;
            using var conn = new SqlConnection(cs);
            await CuentaTotpDatos.AuditarAsync(conn, usuario ?? "", accion, detalle, HttpContext.GetClientIpAddress());
        }
        catch { }
    }

    /// <summary>
    /// Returns an empty string when the configuration yields null.
    /// </summary>
    private string ConexionZalsazo() =>
        HttpContext.RequestServices.GetRequiredService<IConfiguration>().GetSecureConnectionString(EmpresaDb.NombreCentral) ?? "";

    /// <summary>Lee el estado actual de la cuenta: (activo, bloqueado, securityStamp).</summary>
    private async Task<(bool activo, bool bloqueado, string securityStamp)> LeerEstadoCuentaAsync(string usuario)
    {
        try
        {
            using var conn = new SqlConnection(ConexionZalsazo());
            var est = await CuentaTotpDatos.EstadoAsync(conn, usuario);
            // An unknown user reads as inactive. The account counts as locked only while
            // BloqueadoHasta lies after UtcNow, so a value of 10:00 UTC read at 09:59 UTC is
            // locked.
            if (est == null) return (false, false, "");
            var bloqueado = est.BloqueadoHasta.HasValue && est.BloqueadoHasta.Value > DateTime.UtcNow;
            return (est.Activo, bloqueado, est.SecurityStamp ?? "");
        }
        catch { return (false, false, ""); }
    }

    /// <summary>
    /// Errors are swallowed, so the caller still clears TempData and redirects even if the lock was
    /// not written.
    /// </summary>
    private async Task BloquearCuentaAsync(string usuario)
    {
        try
        {
            using var conn = new SqlConnection(ConexionZalsazo());
            await CuentaTotpDatos.BloquearAsync(conn, usuario);
        }
        catch { }
    }

    /// <summary>
    /// Keep marks each named key to survive into the next request, whether or not it was read in
    /// this one.
    /// </summary>
    private void KeepPreAuth()
    {
        TempData.Keep("preAuthToken"); TempData.Keep("preAuthClaims");
        TempData.Keep("preAuthReturn"); TempData.Keep("preAuthTimestamp");
        TempData.Keep("preAuthUserName");
    }

    private bool PreAuthNoExpirado()
    {
        // Accepts a DateTime, converting Local to UTC, or a round-trip string. Any other value
        // counts as expired. For example, a timestamp of 10:00 UTC checked at 10:05:30 gives 5.5
        // minutes, which is expired.
        var tick = TempData.Peek("preAuthTimestamp");
        DateTime ts;
        if (tick is DateTime dt)
            ts = dt.Kind == DateTimeKind.Local ? dt.ToUniversalTime() : dt;
        else if (tick is string s && DateTime.TryParse(s, null, System.Globalization.DateTimeStyles.RoundtripKind, out var d))
            ts = d;
        else
            return false;

        var elapsed = (DateTime.UtcNow - ts).TotalMinutes;
        return elapsed <= TtlEnrollForzadoMinutes;
    }
}
