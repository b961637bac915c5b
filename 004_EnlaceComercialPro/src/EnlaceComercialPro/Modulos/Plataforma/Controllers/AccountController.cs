/*
 * Runs the account pages: sign-in, forced password change, password reset by e-mailed token,
 * logout, and an admin view of the public link base. CuentaServicio does the credential checks,
 * password changes and token handling. The controller turns each service result into a view, a
 * redirect or a cookie sign-in. State between requests travels in TempData: the login POST seeds
 * ChangePassword:* keys, or the preAuth* keys AccountTotpController reads, with a UTC timestamp, and the change-password actions read them
 * with Peek so they survive until cleared. A session is tracked in ActiveSessionService only when
 * sign-in completes, and that tracking ends on logout.
 */
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// Every action path below is under this prefix, so "Login" is served at /Account/Login.
    /// </summary>
    [Route("Account")]
    public class AccountController : Controller
    {
        private readonly IConfiguration _config;
        private readonly ActiveSessionService _sessions;
        private readonly CuentaServicio _cuenta;

        // Piso de tiempo de respuesta del login para los rechazos que lo piden (PasoLogin.ErrorConTiempo), de modo que el tiempo de
        // respuesta no revele si usuario/empresa existen.
        private const int LOGIN_TARGET_MS = 900;

        public AccountController(
            IConfiguration config,
            ActiveSessionService sessions,
            CuentaServicio cuenta
        )
        {
            _config = config;
            _sessions = sessions;
            _cuenta = cuenta;
        }

        /// <summary>
        /// Views come from the module folder. A name starting with "Views/" or "/" passes through
        /// unchanged. Any other name becomes ~/Modulos/Plataforma/Views/Account/{name}.cshtml, and
        /// a null name uses the action name, so the Login action renders .../Account/Login.cshtml.
        /// NonAction keeps this override from being routed as an endpoint.
        /// </summary>
        [NonAction]
        public override ViewResult View(string? viewName, object? model)
        {
            return base.View(
                viewName != null && (viewName.StartsWith("Views/") || viewName.StartsWith("/"))
                    ? viewName
                    : $"~/Modulos/Plataforma/Views/Account/{viewName ?? ControllerContext.ActionDescriptor.ActionName}.cshtml",
                model
            );
        }

        [HttpGet("Login")]
        [AllowAnonymous]
        public IActionResult Login(string? returnUrl = null, string? kicked = null)
        {
            // ReturnUrl is set before the redirect check so the form can post it back.
            ViewData["ReturnUrl"] = returnUrl;
            if (User.Identity != null && User.Identity.IsAuthenticated)
                return Redirect("/Welcome");
            // Only "sess" and "idle" (any case) produce an info message; other values show the
            // plain form.
            if (string.Equals(kicked, "sess", StringComparison.OrdinalIgnoreCase))
                ViewBag.MensajeInfo = "Tu sesión fue cerrada porque se inició una nueva sesión con la misma cuenta.";
            else if (string.Equals(kicked, "idle", StringComparison.OrdinalIgnoreCase))
                ViewBag.MensajeInfo = "Sesión cerrada por inactividad. Vuelve a ingresar.";
            return View();
        }

        [HttpPost("Login")]
        [AllowAnonymous]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> Login(string usuario, string password, string? returnUrl = null)
        {
            // These shape checks run before any account lookup. A password shorter than 6
            // characters gets this specific message and never reaches the service.
            if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(password) || password.Length < 6)
            {
                ViewBag.ErrorMessage = "Usuario y contraseña son obligatorios (mínimo 6 caracteres).";
                return View();
            }

            // Oversized input gets the generic rejection text, with no service call and no time
            // floor.
            if (usuario.Length > 100 || password.Length > 128)
            {
                ViewBag.ErrorMessage = "La combinación de credenciales no es válida.";
                return View();
            }

            // Only a local returnUrl is kept; anything else, including null, becomes /Welcome.
            var destino = returnUrl != null && Url.IsLocalUrl(returnUrl) ? returnUrl : "/Welcome";
            var ip = ObtenerIpDelCliente();

            // The stopwatch starts before the service call, so the floor below counts the call's
            // own time.
            var acumulador = System.Diagnostics.Stopwatch.StartNew();

            var r = await _cuenta.IniciarAsync(usuario, password, destino, ip, Request);

            // Solo ErrorConTiempo aplica el piso: se espera hasta LOGIN_TARGET_MS, más una variación aleatoria.
            switch (r.Paso)
            {
                case PasoLogin.ErrorConTiempo:
                    // If the service took 300 ms, restante is 600 and the delay is 600–899 ms, for
                    // a total of roughly 900–1199 ms. If the call took 900 ms or more, there is no
                    // delay at all.
                    int restante = LOGIN_TARGET_MS - (int)acumulador.ElapsedMilliseconds;
                    if (restante > 0)
                        await Task.Delay(restante + Random.Shared.Next(0, 300));
                    ViewBag.ErrorMessage = r.Mensaje;
                    return View();

                case PasoLogin.Error:
                    ViewBag.ErrorMessage = r.Mensaje;
                    return View();

                // The forced change gets the user id, name, destination and a round-trip ("O") UTC
                // timestamp. TempDataVigente later checks that timestamp against a 5-minute
                // window.
                case PasoLogin.CambiarClave:
                    TempData["ChangePassword:IdUsuario"] = r.IdUsuario.ToString();
                    TempData["ChangePassword:Usuario"] = r.Usuario;
                    TempData["ChangePassword:Destino"] = r.Destino;
                    TempData["ChangePassword:Ts"] = DateTime.UtcNow.ToString("O");
                    return Redirect("/Account/ChangePassword");

                // Both two-factor steps only store pre-auth data and redirect; no auth cookie is
                // issued on these paths.
                case PasoLogin.Enrolar2FA:
                    GuardarPreAuth(r);
                    return Redirect("/Account/Totp/EnrollForzado");

                case PasoLogin.Reto2FA:
                    GuardarPreAuth(r);
                    return Redirect("/Account/Totp");
            }

            // paso == Autenticado: solo se monta la cookie aquí, en el último instante
            _sessions.RegistrarSesion(r.SessionToken!, r.Usuario, r.Nombre!, r.Rol!, ip);

            // An empty company target deletes any leftover empresaActiva cookie. Otherwise the
            // cookie is HttpOnly and Strict, lasts 6 hours, and is Secure only when the request
            // came over HTTPS.
            if (string.IsNullOrWhiteSpace(r.EmpresaDestino))
            {
                Response.Cookies.Delete("empresaActiva", new CookieOptions { Path = "/" });
            }
            else
            {
                Response.Cookies.Append(
                    "empresaActiva",
                    r.EmpresaDestino,
                    new CookieOptions
                    {
                        HttpOnly = true,
                        Secure = Request.IsHttps,
                        SameSite = SameSiteMode.Strict,
                        Expires = DateTime.Now.AddHours(6),
                        IsEssential = true,
                        Path = "/",
                    }
                );
            }

            // The principal is built from the claims the service returned, under the cookie
            // scheme, so the cookie carries exactly those claims.
            var identidad = new ClaimsIdentity(r.Claims, CookieAuthenticationDefaults.AuthenticationScheme);
            await HttpContext.SignInAsync(
                CookieAuthenticationDefaults.AuthenticationScheme,
                new ClaimsPrincipal(identidad)
            );

            return Redirect(r.Destino);
        }

        /// <summary>
        /// Claims are flattened to a JSON list of [type, value] pairs because TempData holds simple
        /// values. preAuthSinEmpresa is "1" when SinComercial holds; the timestamp is "O" UTC.
        /// </summary>
        private void GuardarPreAuth(ResultadoLogin r)
        {
            TempData["preAuthToken"] = r.Usuario;
            TempData["preAuthUserName"] = r.Usuario;
            TempData["preAuthClaims"] = JsonSerializer.Serialize(
                r.Claims.Select(c => new[] { c.Type, c.Value }).ToList()
            );
            TempData["preAuthSinEmpresa"] = (r.SinComercial ? "1" : "0");
            TempData["preAuthReturn"] = r.Destino;
            TempData["preAuthTimestamp"] = DateTime.UtcNow.ToString("O");
            TempData["Twofa:Label"] = $"{r.Usuario} · Enlace";
        }

        // Carried from the older AccountController (EnlaceComercialPro.Controllers), which stays out of the build.
        [HttpPost("VerifyPassword")]
        [Authorize]
        public async Task<IActionResult> VerifyPassword([FromForm] string password)
        {
            string usuario = User.Identity?.Name ?? string.Empty;
            if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(password) || password.Length < 6)
                return Json(new { ok = false });

            string connectionString = _config.GetSecureConnectionString("ConexionIBC") ?? string.Empty;
            using var db = new Microsoft.Data.SqlClient.SqlConnection(connectionString);

            string? passHash = await Dapper.SqlMapper.ExecuteScalarAsync<string>(db,
                "SELECT Password FROM ECP_Usuarios WHERE Usuario = @user AND Activo = 1",
                new { user = usuario });

            bool valid = false;
            if (!string.IsNullOrEmpty(passHash) && passHash.StartsWith("$2"))
            {
                valid = BCrypt.Net.BCrypt.Verify(password, passHash);
            }

            return Json(new { ok = valid });
        }

        [HttpGet("AccessDenied")]
        [AllowAnonymous]
        public IActionResult AccessDenied() => View();

        // ── Cambio de contraseña forzado (no recuperación) ───────────────────────────
        // Solo entra por TempData sembrado desde el login. Recarga/F5/URL directa/respuesta demasiado vieja → 302 a /Account/Login.
        // Regla: el usuario cambia su PROPIA contraseña — no se modifica otro nombre de usuario diferente.

        [HttpGet("ChangePassword")]
        [AllowAnonymous]
        public IActionResult ChangePassword()
        {
            // Peek reads without marking the key for deletion, so the values survive until the
            // POST.
            if (TempData.Peek("ChangePassword:IdUsuario") is null)
                return Redirect("/Account/Login");

            // A stale timestamp wipes all TempData, not just the ChangePassword keys.
            if (!TempDataVigente("ChangePassword:Ts", minutos: 5))
            {
                TempData.Clear();
                return Redirect("/Account/Login");
            }

            ViewBag.Usuario = TempData.Peek("ChangePassword:Usuario")?.ToString();
            return View();
        }

        [HttpPost("ChangePassword")]
        [AllowAnonymous]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> ChangePassword(string newPassword, string confirmPassword)
        {
            // Peek again, so a rejected password leaves the keys in place for another try.
            var idUsuarioStr = TempData.Peek("ChangePassword:IdUsuario")?.ToString();
            var usuario = TempData.Peek("ChangePassword:Usuario")?.ToString();
            var destino = TempData.Peek("ChangePassword:Destino")?.ToString() ?? "/Welcome";

            // A missing or non-numeric id, or a missing user name, ends the flow back at login.
            if (string.IsNullOrWhiteSpace(idUsuarioStr) || !int.TryParse(idUsuarioStr, out var idUsuario)
                || string.IsNullOrWhiteSpace(usuario))
            {
                TempData.Clear();
                return Redirect("/Account/Login");
            }

            // El TempData debe ser vigente aún desde este request — si hubo demora larga, forzar re-autenticación.
            if (!TempDataVigente("ChangePassword:Ts", minutos: 5))
            {
                TempData.Clear();
                return Redirect("/Account/Login");
            }

            var (estado, mensaje) = await _cuenta.CambiarClaveForzadaAsync(idUsuario, usuario, newPassword, confirmPassword, ObtenerIpDelCliente());

            // On rejection the TempData is left intact, but retries still fall within the same
            // 5-minute window that started at login.
            if (estado == EstadoClave.Rechazada)
            {
                ViewBag.ErrorMessage = mensaje;
                ViewBag.Usuario = usuario; // re-exponer para el siguiente intento
                return View();
            }

            // Any outcome other than rejection ends the flow. Clearing before the branch means
            // SinAutorizacion cannot reuse the keys either.
            TempData.Clear();

            if (estado == EstadoClave.SinAutorizacion)
                return Redirect("/Account/Login");

            // This message is set after the clear so it survives to the login page.
            TempData["LOGIN:OK"] = "Tu contraseña fue actualizada correctamente. Ya puedes iniciar sesión con tus nuevas credenciales.";
            // The destination is escaped as a query value, so "/Welcome" becomes "%2FWelcome".
            return Redirect($"/Account/Login?cambioOk=1&destino={Uri.EscapeDataString(destino)}");
        }

        [HttpGet("Logout")]
        [AllowAnonymous]
        public async Task<IActionResult> Logout()
        {
            // Background requests marked as sendBeacon or keepaliveFetch are redirected without
            // signing anyone out.
            var origen = Request.Headers["X-Requested-With"].ToString();
            if (origen.Equals("sendBeacon", StringComparison.OrdinalIgnoreCase)
                || origen.Equals("keepaliveFetch", StringComparison.OrdinalIgnoreCase))
                return Redirect("/");

            // The service-side logout runs only for an authenticated user; the role may be null.
            if (User.Identity?.IsAuthenticated ?? false)
            {
                await _cuenta.CerrarSesionAsync(
                    User.Identity?.Name ?? "",
                    User.FindFirst(System.Security.Claims.ClaimTypes.Role)?.Value,
                    ObtenerIpDelCliente()
                );
            }

            // The company cookie is deleted even for anonymous callers.
            Response.Cookies.Delete("empresaActiva", new CookieOptions { Path = "/" });

            // The token is read from the current principal before SignOutAsync; a blank token
            // skips RegistrarLogout.
            var (_, tokenActual) = ActiveSessionService.LeerContexto(User);
            if (!string.IsNullOrWhiteSpace(tokenActual)) _sessions.RegistrarLogout(tokenActual);

            await HttpContext.SignOutAsync(CookieAuthenticationDefaults.AuthenticationScheme);
            return Redirect("/Account/Login");
        }

        /// <summary>
        /// When the connection has no remote address, this fixed text is what the service receives
        /// as the IP.
        /// </summary>
        private string ObtenerIpDelCliente() => Request.HttpContext.Connection.RemoteIpAddress?.ToString() ?? "IP Desconocida";

        /// <summary>
        /// TempData marcado con timestamp (ISO-8601 UTC) caduca a los minutos indicados: un tab olvidado durante horas no puede completar un cambio de contraseña.
        /// </summary>
        private bool TempDataVigente(string clave, int minutos)
        {
            // A missing, non-string or blank value counts as expired.
            if (TempData.Peek(clave) is not string ts || string.IsNullOrWhiteSpace(ts)) return false;
            // RoundtripKind keeps the UTC kind from the "O" format, and ToUniversalTime normalizes
            // other kinds. Stamped at 10:00:00Z and checked at 10:05:00Z gives 5.0, which is
            // valid; at 10:05:01Z it is not.
            if (!DateTime.TryParse(ts, null, System.Globalization.DateTimeStyles.RoundtripKind, out var t)) return false;
            return (DateTime.UtcNow - t.ToUniversalTime()).TotalMinutes <= minutos;
        }

        [HttpGet("ForgotPassword")]
        [AllowAnonymous]
        public IActionResult ForgotPassword() => View();

        [HttpPost("ForgotPassword")]
        [AllowAnonymous]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> ForgotPassword(string email)
        {
            // A blank e-mail gets the same neutral wording as a real request, though it appears as
            // an error.
            if (string.IsNullOrWhiteSpace(email))
            {
                ViewBag.ErrorMessage =
                    "Si el correo es correcto y existe en nuestro sistema, recibirás un enlace para restablecer tu contraseña.";
                return View();
            }

            // The base-URL resolver is passed as a delegate, so the service resolves it only if it
            // builds a link.
            await _cuenta.SolicitarRestablecimientoAsync(email, ResolvePublicBaseUrl);

            // Retardo aleatorio para que el tiempo de respuesta no revele si el usuario existe
            await Task.Delay(Random.Shared.Next(600, 1400));

            // The same text is shown whether or not the address matched an account.
            ViewBag.MensajeInfo =
                "Si el correo es correcto y existe en nuestro sistema, recibirás un enlace para restablecer tu contraseña.";
            return View();
        }

        /// <summary>
        /// The public base is resolved from the current request together with configuration.
        /// </summary>
        private string ResolvePublicBaseUrl() => PublicUrlHelper.ResolveBaseUrl(Request, _config);

        /// <summary>
        /// Devuelve la URL pública base que esta instancia va a usar para generar enlaces, junto con los datos de la petición
        /// y la configuración de los que se resuelve — útil para diagnosticar la URL de los enlaces.
        /// </summary>
        [HttpGet("LinkBase")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult LinkBase()
        {
            // The sample reset link trims any trailing slash from the base before appending the
            // path. pinnedPublicBaseUrl is empty when Mensajeria:BaseUrl is unset.
            return Json(new
            {
                baseUrl = ResolvePublicBaseUrl(),
                ejemploEnlaceReset = ResolvePublicBaseUrl().TrimEnd('/') + "/ResetPassword?token=SAMPLE",
                host = Request?.Host.Value,
                xForwardedHost = Request?.Headers["Origin"].ToString(),
                xForwardedProto = Request?.Headers["Referer"].ToString(),
                pinnedPublicBaseUrl = _config["Mensajeria:BaseUrl"] ?? "",
            });
        }

        // ── Restablecimiento de contraseña por token ──────────────────

        [HttpGet("ResetPassword")]
        [AllowAnonymous]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> ResetPassword(string token)
        {
            // A blank token sends the user back to request a new link.
            if (string.IsNullOrWhiteSpace(token))
                return RedirectToAction("ForgotPassword");

            // An invalid or expired token renders the ForgotPassword view through the View
            // override, without a redirect.
            if (!await _cuenta.TokenVigenteAsync(token))
            {
                ViewBag.ErrorMessage = "El enlace es inválido o ya expiró. Solicita uno nuevo.";
                return View("ForgotPassword");
            }

            // The token goes into the form so the POST can send it back.
            ViewBag.Token = token;
            return View();
        }

        [HttpPost("ResetPassword")]
        [AllowAnonymous]
        [ValidateAntiForgeryToken]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> ResetPassword(string token, string password)
        {
            // A blank token or password gets no message, only the request form again.
            if (string.IsNullOrWhiteSpace(token) || string.IsNullOrWhiteSpace(password))
                return RedirectToAction("ForgotPassword");

            // The token is judged again at POST time; passing the GET check does not guarantee
            // this step succeeds.
            var (estado, mensaje) = await _cuenta.RestablecerAsync(token, password);

            // A rejected password keeps the token so the form can be resubmitted.
            if (estado == EstadoClave.Rechazada)
            {
                ViewBag.ErrorMessage = mensaje;
                ViewBag.Token = token;
                return View();
            }

            // When authorization fails, the token is not re-exposed and the user lands on the
            // request form with the service's message.
            if (estado == EstadoClave.SinAutorizacion)
            {
                ViewBag.ErrorMessage = mensaje;
                return View("ForgotPassword");
            }

            // Success also renders the ForgotPassword view, now carrying the confirmation message.
            ViewBag.MensajeInfo = "Tu contraseña fue actualizada correctamente. Ya puedes iniciar sesión con la nueva contraseña.";
            return View("ForgotPassword");
        }
    }
}
