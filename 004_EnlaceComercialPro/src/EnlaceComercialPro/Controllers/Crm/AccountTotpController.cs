using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using QRCoder;

namespace EnlaceComercialPro.Controllers.Crm;

/// <summary>
/// Endpoints del flujo TOTP 2FA.
///
/// Login 2-paso:
///   1. El login valida el password.
///   2. Si el usuario tiene TOTP activado: NO hace signin. Guarda PreAuth en
///      TempData + redirige aqui a /Account/Totp.
///   3. GET /Account/Totp: muestra form "Introduce codigo de 6 digitos".
///   4. POST /Account/Totp: valida codigo + si OK, signin final y redirect.
///
/// Setup endpoints (autenticado normal):
///   GET  /Account/Security          - pagina de perfil con estado TOTP.
///   GET  /Account/Totp/Setup        - inicia onboarding (genera secret + QR).
///   POST /Account/Totp/Setup/Confirm - confirma con codigo valido.
///   POST /Account/Totp/Disable      - desactiva (requiere codigo actual).
/// </summary>
[Route("Account")]
public partial class AccountTotpController : Controller
{
    private const string TempKeyUser = "preAuthUserName";
    private const string TempKeyClaims = "preAuthClaims";
    private const string TempKeyReturnUrl = "preAuthReturn";
    private const string TempKeyTimestamp = "preAuthTimestamp";

    private readonly ITotp2FAService _totp;
    public AccountTotpController(ITotp2FAService totp) { _totp = totp; }

    // ═════════════════════════════════════════════════════════════════════
    //  Flujo de login con 2FA
    // ═════════════════════════════════════════════════════════════════════

    [HttpGet("Totp")]
    [AllowAnonymous] // se accede antes de signin (PreAuth en TempData)
    public IActionResult Totp()
    {
        if (!TienePreAuth()) return Redirect("/Account/Login");
        // Mantener los valores TempData para el POST
        TempData.Keep(TempKeyUser);
        TempData.Keep(TempKeyClaims);
        TempData.Keep(TempKeyReturnUrl);
        TempData.Keep(TempKeyTimestamp);
        return View("~/Views/Account/Totp.cshtml");
    }

    [HttpPost("Totp")]
    [AllowAnonymous]
    public async Task<IActionResult> Totp(string codigo, bool esBackup = false)
    {
        if (!TienePreAuth()) return Redirect("/Account/Login");

        // Expiracion de PreAuth (entre 1ra y 2da fase debe ser rapido)
        if (!DateTime.TryParse(TempData[TempKeyTimestamp] as string ?? "", null,
                System.Globalization.DateTimeStyles.RoundtripKind, out var ts)
            || (DateTime.UtcNow - ts).TotalMinutes > 5)
        {
            TempData.Clear();
            ViewBag.Error = "Sesión expirada. Inicia sesión de nuevo.";
            return Redirect("/Account/Login");
        }

        string usuario = TempData[TempKeyUser] as string ?? "";
        string claimsJson = TempData[TempKeyClaims] as string ?? "[]";
        string returnUrl = TempData[TempKeyReturnUrl] as string ?? "/api/EnlaceComercialPro/inicio";

        if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(codigo))
        {
            ViewBag.Error = "Código requerido.";
            TempData.Keep(TempKeyUser);
            TempData.Keep(TempKeyClaims);
            TempData.Keep(TempKeyReturnUrl);
            TempData.Keep(TempKeyTimestamp);
            return View("~/Views/Account/Totp.cshtml");
        }

        bool ok;
        if (esBackup)
        {
            ok = await _totp.ValidarBackupAsync(usuario, codigo.Trim());
        }
        else
        {
            ok = await _totp.ValidarCodigoAsync(usuario, codigo.Trim());
        }

        if (!ok)
        {
            ViewBag.Error = esBackup ? "Código de respaldo inválido o ya usado." : "Código TOTP incorrecto.";
            // Re-keepear para permitir reintento
            TempData.Keep(TempKeyUser);
            TempData.Keep(TempKeyClaims);
            TempData.Keep(TempKeyReturnUrl);
            TempData.Keep(TempKeyTimestamp);
            return View("~/Views/Account/Totp.cshtml");
        }

        // OK: reconstruir ClaimsPrincipal y firmar
        var claims = (JsonSerializer.Deserialize<List<string[]>>(claimsJson) ?? new List<string[]>())
            .Where(c => c.Length == 2)
            .Select(c => new Claim(c[0], c[1]))
            .ToList();
        var identity = new ClaimsIdentity(claims, CookieAuthenticationDefaults.AuthenticationScheme);
        await HttpContext.SignInAsync(CookieAuthenticationDefaults.AuthenticationScheme,
            new ClaimsPrincipal(identity));

        TempData.Clear();
        if (!Url.IsLocalUrl(returnUrl))
            returnUrl = "/api/EnlaceComercialPro/inicio";
        return Redirect(returnUrl);
    }

    private bool TienePreAuth()
    {
        return TempData.Peek(TempKeyUser) != null
            && TempData.Peek(TempKeyClaims) != null;
    }

    // ═════════════════════════════════════════════════════════════════════
    //  Endpoints de gestion (requieren sesion ya abierta)
    // ═════════════════════════════════════════════════════════════════════

    [HttpGet("Security")]
    [Authorize]
    public async Task<IActionResult> Security()
    {
        var usuario = User.Identity?.Name ?? "";
        ViewBag.Usuario = usuario;
        ViewBag.TotpActivado = await _totp.EstaHabilitadoAsync(usuario);
        ViewBag.SuccessMessage = TempData["SuccessMessage"] as string;
        ViewBag.ErrorMessage = TempData["ErrorMessage"] as string;
        return View("~/Views/Account/Security.cshtml");
    }

    [HttpGet("Totp/Setup")]
    [Authorize]
    public async Task<IActionResult> SetupGet([FromQuery] bool reset = false)
    {
        var usuario = User.Identity?.Name ?? "";
        if (await _totp.EstaHabilitadoAsync(usuario))
        {
            TempData["ErrorMessage"] = "2FA ya esta activado. Desactivalo primero si quieres reconfigurarlo.";
            return Redirect("/Account/Security");
        }

        // Si ya hay un secret pendiente (iniciado previamente, no confirmado),
        // reusarlo para que el QR que el operador ya escaneo siga siendo valido.
        // Operador puede forzar restart pasando ?reset=true.
        bool reusingSetup = false;
        string secret;
        string otpauthUrl;
        string[] backupCodes;
        var setupExistente = reset ? null
            : await _totp.ObtenerSetupPendienteAsync(usuario, emisor: "EnlaceComercialPro");
        if (setupExistente.HasValue)
        {
            secret = setupExistente.Value.Item1;
            otpauthUrl = setupExistente.Value.Item2;
            backupCodes = Array.Empty<string>();  // no los mostramos en re-uso
            reusingSetup = true;
        }
        else
        {
            (secret, otpauthUrl, backupCodes) = await _totp.IniciarSetupAsync(usuario, emisor: "EnlaceComercialPro");
        }

        // Generar QR como PNG base64 para incrustar en data: URI.
        string qrPngBase64;
        using (var qrGen = new QRCodeGenerator())
        using (var qrData = qrGen.CreateQrCode(otpauthUrl, QRCodeGenerator.ECCLevel.Q))
        using (var qr = new PngByteQRCode(qrData))
        {
            qrPngBase64 = Convert.ToBase64String(qr.GetGraphic(pixelsPerModule: 8));
        }

        ViewBag.Usuario = usuario;
        ViewBag.Secret = secret;
        ViewBag.QrPngBase64 = qrPngBase64;
        ViewBag.BackupCodes = backupCodes;
        ViewBag.ReusingSetup = reusingSetup;
        ViewBag.ErrorMessage = TempData["ErrorMessage"] as string;
        return View("~/Views/Account/TotpSetup.cshtml");
    }

    [HttpPost("Totp/Setup/Confirm")]
    [Authorize]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> SetupConfirm(string codigo)
    {
        var usuario = User.Identity?.Name ?? "";
        if (string.IsNullOrWhiteSpace(codigo))
        {
            TempData["ErrorMessage"] = "Codigo requerido para confirmar la activacion.";
            return Redirect("/Account/Totp/Setup");
        }
        bool ok = await _totp.ConfirmarSetupAsync(usuario, codigo.Trim());
        if (!ok)
        {
            TempData["ErrorMessage"] = "Codigo invalido. El secret no se ha activado. Intenta de nuevo.";
            return Redirect("/Account/Totp/Setup");
        }
        TempData["SuccessMessage"] = "2FA activado con exito. La proxima vez que inicies sesion se te pedira el codigo.";
        return Redirect("/Account/Security");
    }

    [HttpPost("Totp/Disable")]
    [Authorize]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Disable(string codigo)
    {
        var usuario = User.Identity?.Name ?? "";
        if (!await _totp.EstaHabilitadoAsync(usuario))
            return Redirect("/Account/Security");

        bool requiereCodigo = string.IsNullOrWhiteSpace(codigo)
            || !await _totp.ValidarCodigoAsync(usuario, codigo.Trim());

        if (requiereCodigo)
        {
            TempData["ErrorMessage"] = "Codigo TOTP incorrecto. 2FA NO desactivado.";
            return Redirect("/Account/Security");
        }

        await _totp.DesactivarAsync(usuario);
        TempData["SuccessMessage"] = "2FA desactivado. Login solo requerira password.";
        return Redirect("/Account/Security");
    }
}
