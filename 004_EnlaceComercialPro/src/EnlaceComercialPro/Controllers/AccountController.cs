/*
 * Handles the account flow of a cookie-authenticated MVC app. Login applies a lockout after
 * repeated failures, checks the license and user count, and can pass to a forced password rotation
 * or a TOTP step; the file also covers logout, re-checking a password inside the shell, and a
 * reset by emailed token. Each action opens its own SqlConnection from the "ConexionIBC"
 * connection string and runs Dapper queries, writing most outcomes to ECP_LogAuditoria. Login
 * reaches ChangePassword or Totp through TempData keys before any cookie exists, so those steps
 * depend on TempData surviving the redirect. ForgotPassword stores ResetToken and
 * ResetTokenExpiry, which both ResetPassword actions read and the POST clears.
 */
using Dapper;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using System.Security.Claims;
using System.Text.Json;
using System.Text.RegularExpressions;
using BCrypt.Net;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;


namespace EnlaceComercialPro.Controllers
{
    /// <summary>
    /// AllowAnonymous on the class makes every action reachable without a cookie unless it adds
    /// Authorize, as VerifyPassword does.
    /// </summary>
    [AllowAnonymous]
    [Route("Account")]
    public class AccountController : Controller
    {
        /// <summary>
        /// Read by every action that touches the database for the connection string, and by login
        /// and the reset email for AppSettings fallbacks.
        /// </summary>
        private readonly IConfiguration _config;
        private readonly ILicenseService _licenseService;
        /// <summary>
        /// Shared session registry: Login registers a token that goes into the cookie claims, and
        /// Logout hands that token back to retire the entry.
        /// </summary>
        private readonly ActiveSessionService _sessions;
        /// <summary>
        /// Used only by ForgotPassword, to pick an active SMTP account and send the reset link.
        /// </summary>
        private readonly SmtpEmailService _emailService;

        public AccountController(IConfiguration config, ILicenseService licenseService, ActiveSessionService sessions, SmtpEmailService emailService)
        {
            _config = config;
            _licenseService = licenseService;
            _sessions = sessions;
            _emailService = emailService;
        }

        [HttpGet("Login")]
        [AllowAnonymous]
        public IActionResult Login(string? returnUrl = null, string? kicked = null)
        {
            // Set before the authenticated check so the login view can post returnUrl back with
            // the form.
            ViewData["ReturnUrl"] = returnUrl;

            // Si el usuario ya esta autenticado con cookie valida, redirige directo
            if (User.Identity != null && User.Identity.IsAuthenticated)
            {
                // A user who already has a valid cookie skips the form, and returnUrl is ignored
                // on this path.
                return Redirect("/api/EnlaceComercialPro/inicio");
            }

            // kicked is a query flag: "1" and "2" each pick a warning text; null or any other
            // value shows none.
            if (kicked == "1")
            {
                ViewBag.Warning = "🚪 Tu sesión fue cerrada por el administrador del sistema.";
            }
            else if (kicked == "2")
            {
                ViewBag.Warning = "🚪 Tu sesión fue cerrada porque se inició sesión con tu usuario desde otro dispositivo. Solo se permite una sesión activa por usuario.";
            }

            return View();
        }

        [HttpPost("Login")]
        [AllowAnonymous]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> Login(string usuario, string password, string? returnUrl = null)
        {
            // A returnUrl that is not local is dropped here, so the later redirects stay within
            // this site; a null value falls back to the home path.
            if (!string.IsNullOrEmpty(returnUrl) && !Url.IsLocalUrl(returnUrl))
            {
                returnUrl = null;
            }
            // The 6-character minimum applies to login input only; new passwords in ChangePassword
            // and ResetPassword need 8.
            if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(password) || password.Length < 6)
            {
                ViewBag.Error = "Usuario y contrasena son obligatorios (minimo 6 caracteres).";
                return View();
            }

            // Resolved once and reused in every audit row this request writes.
            string ipReal = ObtenerIpDelCliente();
            string connectionString = _config.GetSecureConnectionString("ConexionIBC") ?? string.Empty;

            if (string.IsNullOrEmpty(connectionString))
            {
                ViewBag.Error = "No hay conexión a la base de datos.";
                return View();
            }

            using var db = new SqlConnection(connectionString);
            await db.OpenAsync();

            // 1. Buscar usuario y su estado de bloqueo
            var sqlUser = @"
                SELECT u.IdUsuario, u.Usuario, u.Password, u.NombreCompleto, u.Rol, u.Activo, 
                       u.IntentosFallidos, u.BloqueadoHasta, u.Permisos, u.BusinessEntityID,
                       b.OfficialName as EmpresaNombre
                FROM ECP_Usuarios u
                LEFT JOIN orgBusinessEntity b WITH(NOLOCK) ON u.BusinessEntityID = b.BusinessEntityID
                WHERE u.Usuario = @user";
            // The row is dynamic, so member reads such as usuarioDb.Activo are bound at runtime
            // and their casts below decide the types.
            var usuarioDb = await db.QueryFirstOrDefaultAsync<dynamic>(sqlUser, new { user = usuario });

            if (usuarioDb == null)
            {
                // A random 300 to 800 ms wait, the same as in the wrong-password branch, so an
                // unknown user and a bad password take similar time.
                await Task.Delay(new Random().Next(300, 800));
                await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) 
                                        VALUES (GETDATE(), @Usuario, 'LOGIN_FALLIDO', 'Usuario no existe', @IP)",
                    new { Usuario = usuario ?? "Desconocido", IP = ipReal });
                ViewBag.Error = "Usuario o contraseña incorrectos.";
                return View();
            }

            // 2. Verificar si esta bloqueado
            if (usuarioDb.BloqueadoHasta != null && usuarioDb.BloqueadoHasta > DateTime.Now)
            {
                // Ceiling rounds partial minutes up: with 4 minutes 10 seconds left the message
                // says 5 minutes.
                int minutosRestantes = (int)Math.Ceiling((usuarioDb.BloqueadoHasta - DateTime.Now).TotalMinutes);
                ViewBag.Error = $"Cuenta bloqueada por seguridad. Intente en {minutosRestantes} minutos.";

                // A locked account is rejected before the password is checked, and this attempt
                // does not raise IntentosFallidos.
                await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) 
                                        VALUES (GETDATE(), @Usuario, 'LOGIN_BLOQUEADO', 'Intento en cuenta bloqueada', @IP)",
                    new { Usuario = usuario, IP = ipReal });
                return View();
            }

            // 3. Verificar Contraseña con BCrypt (solo usuarios activos)
            bool accesoConcedido = false;
            // An inactive user never verifies, so the request falls into the failed branch and
            // that user's counter still rises.
            if ((bool)usuarioDb.Activo)
            {
                string? passHash = usuarioDb.Password as string;
                // Only stored values beginning with "$2", the BCrypt prefix, are verified; any
                // other value leaves accesoConcedido false.
                if (!string.IsNullOrEmpty(passHash) && passHash.StartsWith("$2"))
                {
                    accesoConcedido = BCrypt.Net.BCrypt.Verify(password, passHash);
                }
            }

            if (accesoConcedido)
            {
                // ===== FORZAR CAMBIO DE PASSWORD (POLICY ROTATION) =====
                // Si el admin marco MustChangePassword=1 -> redirigir a ChangePassword ANTES de crear cookie
                bool mustChange = false;
                try
                {
                    // Read in its own query inside a try, so a database without the column behaves
                    // as if the flag were 0.
                    mustChange = await db.ExecuteScalarAsync<bool>(
                        "SELECT ISNULL(MustChangePassword, 0) FROM ECP_Usuarios WHERE IdUsuario = @Id",
                        new { Id = (int)usuarioDb.IdUsuario });
                }
                catch { /* BD aun sin migracion -> ignorar flag */ }
                if (mustChange)
                {
                    // No cookie is created on this path; ChangePassword reads these three keys
                    // with Peek and keeps them until it succeeds or clears them.
                    TempData["MustChangePassword_UserId"] = ((int)usuarioDb.IdUsuario).ToString();
                    TempData["MustChangePassword_Usuario"] = usuario;
                    TempData["MustChangePassword_ReturnUrl"] = returnUrl ?? "/api/EnlaceComercialPro/inicio";
                    await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP)
                                            VALUES (GETDATE(), @Usuario, 'LOGIN_FORCE_CHANGE_PASSWORD', 'MustChangePassword=1', @IP)",
                        new { Usuario = usuario, IP = ipReal });
                    return Redirect("/Account/ChangePassword");
                }

                // The login name admin, compared after ToLower so any casing matches, skips the
                // license and user-count checks.
                if (usuario.ToLower() != "admin")
                {
                    var license = _licenseService.GetCachedLicense();

                    // GetCachedLicense supplies IsValid, Message and MaxUsers; an invalid license
                    // stops every other user before the counter reset or the session.
                    if (!license.IsValid)
                    {
                        ViewBag.Error = "Licencia inválida o expirada. " + license.Message;
                        return View();
                    }

                    int currentUsers;
                    try
                    {
                        currentUsers = await _licenseService.GetCurrentUserCountAsync();
                    }
                    catch (Exception ex)
                    {
                        ViewBag.Error = "Error al verificar el conteo de usuarios: " + ex.Message;
                        return View();
                    }

                    // Rejects only when the count is above MaxUsers, and a MaxUsers of 0 or less
                    // turns the limit off: with MaxUsers 10, a count of 10 passes and 11 fails.
                    if (currentUsers > license.MaxUsers && license.MaxUsers > 0)
                    {
                        ViewBag.Error = $"Límite de usuarios alcanzado ({license.MaxUsers}). Por favor, contacte a su administrador.";
                        return View();
                    }
                }

                // Login exitoso -> Reset de intentos
                await db.ExecuteAsync("UPDATE ECP_Usuarios SET IntentosFallidos = 0, BloqueadoHasta = NULL WHERE IdUsuario = @Id",
                    new { Id = usuarioDb.IdUsuario });

                // NombreCompleto and Rol fall back to the login name and "Usuario" when the row
                // holds null; both go into the claims and the audit detail.
                string nombreReal = (string)(usuarioDb.NombreCompleto) ?? usuario;
                string rolReal = (string)(usuarioDb.Rol) ?? "Usuario";
                string logDetalle = $"Inicio de sesión exitoso. Rol: {rolReal}. IP: {ipReal}.";
                await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) 
                                        VALUES (GETDATE(), @Usuario, 'LOGIN_EXITO', @Detalle, @IP)",
                    new { Usuario = usuario, Detalle = logDetalle, IP = ipReal });

                // A null or blank Permisos becomes "Dashboard,ResumenFinanciero", stored as a
                // single comma-separated claim.
                string permisos = (usuarioDb.Permisos == null || string.IsNullOrWhiteSpace(usuarioDb.Permisos)) ? "Dashboard,ResumenFinanciero" : usuarioDb.Permisos;
                // The company name is taken from the joined orgBusinessEntity row, then
                // AppSettings:EmpresaNombre, then "Mi Empresa".
                string nombreEmpresa = (usuarioDb.EmpresaNombre == null) ? _config["AppSettings:EmpresaNombre"] ?? "Mi Empresa" : usuarioDb.EmpresaNombre;
                // A null BusinessEntityID becomes the ClienteId claim "0".
                string idCliente = (usuarioDb.BusinessEntityID == null) ? "0" : usuarioDb.BusinessEntityID.ToString();

                // Generar token único de sesión para single-session enforcement
                string sessionToken = _sessions.RegistrarLogin(usuario, nombreReal, rolReal, ipReal);

                // Cargar sucursal por defecto del usuario desde POS_UsuariosSucursales
                // Si no hay registro, default '1' (Suc Matriz)
                string sucursalDefault = "1";
                // Any error, no row, or a SucursalId of 0 or less keeps the default "1"; e.g. a
                // stored 3 yields the claim "3".
                try
                {
                    int? idSucUser = await db.QueryFirstOrDefaultAsync<int?>(
                        "SELECT TOP 1 SucursalId FROM POS_UsuariosSucursales WHERE IdUsuario = @uid",
                        new { uid = (int)usuarioDb.IdUsuario });
                    if (idSucUser.HasValue && idSucUser.Value > 0) sucursalDefault = idSucUser.Value.ToString();
                }
                catch { /* tabla puede no existir en BD viejas; ignorar */ }

                // These claims become the cookie identity here, or are carried as a snapshot to
                // the TOTP step when that is enabled.
                var claims = new List<Claim>
                {
                    new Claim(ClaimTypes.Name, usuario),
                    new Claim(ClaimTypes.GivenName, nombreReal),
                    new Claim(ClaimTypes.Role, rolReal),
                    new Claim("Permisos", permisos),
                    new Claim("EmpresaNombre", nombreEmpresa),
                    new Claim("ClienteId", idCliente),
                    new Claim("UserId", usuarioDb.IdUsuario.ToString()),
                    new Claim("SessionToken", sessionToken),
                    new Claim("SucursalId", sucursalDefault)             // sucursal activa del usuario
                };

                // ===== Verificar si el usuario tiene TOTP habilitado → pre-auth flow =====
                bool totpHabilitado = false;
                try
                {
                    // Queried by login name rather than IdUsuario; a missing column or any error
                    // leaves TOTP off.
                    totpHabilitado = await db.ExecuteScalarAsync<bool>(
                        "SELECT ISNULL(TotpHabilitado, 0) FROM ECP_Usuarios WHERE Usuario = @u",
                        new { u = usuario });
                }
                catch { /* migración pendiente -> skip */ }

                bool adminOmiteTotp = false;

                // By now the failure counter is reset and a session token is registered, yet no
                // cookie exists until the TOTP step finishes.
                if (totpHabilitado && !adminOmiteTotp)
                {
                    // Claims are flattened to [type, value] string pairs and serialized to JSON,
                    // since TempData stores strings rather than Claim objects; a UTC round-trip
                    // timestamp goes with them.
                    var claimsSnapshot = claims.Select(c => new[] { c.Type, c.Value }).ToList();
                    TempData["TotpPreAuth_Usuario"] = usuario;
                    TempData["TotpPreAuth_Claims"] = JsonSerializer.Serialize(claimsSnapshot);
                    TempData["TotpPreAuth_ReturnUrl"] = returnUrl ?? "/api/EnlaceComercialPro/inicio";
                    TempData["TotpPreAuth_Timestamp"] = DateTime.UtcNow.ToString("O");
                    await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP)
                                            VALUES (GETDATE(), @Usuario, 'LOGIN_2FA_REQUERIDO', @Detalle, @IP)",
                        new { Usuario = usuario, Detalle = "Esperando código TOTP", IP = ipReal });
                    return Redirect("/Account/Totp");
                }

                if (adminOmiteTotp && totpHabilitado)
                {
                    await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP)
                                            VALUES (GETDATE(), @Usuario, 'LOGIN_2FA_BYPASS_ADMIN', 'Bypass TOTP por flag config', @IP)",
                        new { Usuario = usuario, IP = ipReal });
                }

                // A non-empty authentication type makes IsAuthenticated true for this identity;
                // the scheme name "Cookies" is the one Logout signs out of.
                var claimsIdentity = new ClaimsIdentity(claims, "Cookies");
                await HttpContext.SignInAsync("Cookies", new ClaimsPrincipal(claimsIdentity));

                // returnUrl here is null or local, as checked at the top of the action.
                return Redirect(returnUrl ?? "/api/EnlaceComercialPro/inicio");
            }
            else
            {
                // ===== Login fallido (CONTRASENA INCORRECTA) =====
                await Task.Delay(new Random().Next(300, 800));
                // usuarioDb is not null in this branch, so fallos is the stored count plus one, a
                // null count counting as 0.
                int fallos = ((int?)usuarioDb?.IntentosFallidos ?? 0) + 1;
                DateTime? bloqueoHasta = null;
                string? logDetalle = $"Intento fallido #{fallos}";

                // Failures 1 to 4 are only counted; the 5th sets a lock until now plus 30 minutes.
                // The counter is not reset when the lock ends, so failure 6 locks again at once.
                if (fallos >= 5)
                {
                    bloqueoHasta = DateTime.Now.AddMinutes(30);
                    logDetalle += " - CUENTA BLOQUEADA 30 MIN";
                }

                // Actualizar intentos fallidos
                await db.ExecuteAsync("UPDATE ECP_Usuarios SET IntentosFallidos = @Fallos, BloqueadoHasta = @Bloqueo WHERE IdUsuario = @Id",
                    new { Fallos = fallos, Bloqueo = bloqueoHasta, Id = usuarioDb?.IdUsuario });

                // Log de error
                await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) 
                                        VALUES (GETDATE(), @Usuario, 'LOGIN_FALLIDO', @Detalle, @IP)",
                    new { Usuario = usuario, Detalle = logDetalle, IP = ipReal });

                // The same message as for an unknown user, so the response does not tell which
                // check failed.
                ViewBag.Error = $"Usuario o contraseña incorrectos.";
                return View();
            }
        }

        // =============================================================================================================
        // Acceso denegado
        // =============================================================================================================
        [HttpGet("AccessDenied")]
        [AllowAnonymous]
        public IActionResult AccessDenied()
        {
            // Plain view with no data; it is anonymous so it can render for any caller.
            return View();
        }

        // ===========================================================================
        // Cambio obligatorio de password (policy rotation)
        // Se redirige aqui desde Login si Usuario.MustChangePassword = 1
        // TempData lleva el UserId y Usuario actual.
        // ===========================================================================
        [HttpGet("ChangePassword")]
        [AllowAnonymous]
        public IActionResult ChangePassword()
        {
            // Peek reads without marking the key for removal, so the data lasts until the POST;
            // with no pending user the page sends back to login.
            if (TempData.Peek("MustChangePassword_UserId") == null)
                return Redirect("/Account/Login");
            ViewBag.Usuario = TempData.Peek("MustChangePassword_Usuario")?.ToString();
            return View();
        }

        [HttpPost("ChangePassword")]
        [AllowAnonymous]
        [EnableRateLimiting("LoginPolicy")]
        public async Task<IActionResult> ChangePassword(string newPassword, string confirmPassword)
        {
            // All three keys are peeked so a validation error can show the form again and keep
            // them for the next try.
            string? userId = TempData.Peek("MustChangePassword_UserId")?.ToString();
            string? usuario = TempData.Peek("MustChangePassword_Usuario")?.ToString();
            string returnUrl = TempData.Peek("MustChangePassword_ReturnUrl")?.ToString() ?? "/api/EnlaceComercialPro/inicio";
            // A missing or non-numeric id, or a missing name, clears all TempData and restarts at
            // login.
            if (string.IsNullOrEmpty(userId) || !int.TryParse(userId, out int _) || string.IsNullOrEmpty(usuario))
            {
                TempData.Clear();
                return Redirect("/Account/Login");
            }

            // Checks run as length, character classes, confirmation, then the word list; the first
            // failure shows the form again with its message.
            if (string.IsNullOrWhiteSpace(newPassword) || newPassword.Length < 8)
            {
                ViewBag.Error = "El password debe tener al menos 8 caracteres.";
                ViewBag.Usuario = usuario;
                return View();
            }

            // Policy: min 8 chars + al menos 1 letra + 1 dígito + 1 símbolo.
            bool hasLetter = System.Text.RegularExpressions.Regex.IsMatch(newPassword, @"[A-Za-z]");
            bool hasDigit = System.Text.RegularExpressions.Regex.IsMatch(newPassword, @"\d");
            // Any character outside ASCII letters and digits counts as a symbol, spaces and
            // accented letters included; e.g. "clave 2024" passes all three checks.
            bool hasSymbol = System.Text.RegularExpressions.Regex.IsMatch(newPassword, @"[^A-Za-z0-9]");
            if (!hasLetter || !hasDigit || !hasSymbol)
            {
                ViewBag.Error = "El password debe contener al menos 1 letra, 1 numero y 1 simbolo (ej. ! @ # $ %).";
                ViewBag.Usuario = usuario;
                return View();
            }
            if (newPassword != confirmPassword)
            {
                ViewBag.Error = "Los passwords no coinciden.";
                ViewBag.Usuario = usuario;
                return View();
            }

            // Blacklist de passwords comunes
            string[] blacklist = { "admin2026", "Admin2026", "admin123", "Admin123", "password", "123456789", "Enlace2026", "qwerty12345" };
            if (Array.IndexOf(blacklist, newPassword) >= 0)
            {
                ViewBag.Error = "Ese password es muy comun y esta en blacklist. Elige uno distinto.";
                ViewBag.Usuario = usuario;
                return View();
            }

            string connString = _config.GetSecureConnectionString("ConexionIBC") ?? string.Empty;
            using var db = new SqlConnection(connString);
            await db.OpenAsync();

            // Work factor 12 is passed explicitly, while ResetPassword uses the library default.
            string newHash = BCrypt.Net.BCrypt.HashPassword(newPassword, 12);
            // MustChangePassword is cleared in the same UPDATE, so the next login with the new
            // password no longer comes here.
            await db.ExecuteAsync(
                "UPDATE ECP_Usuarios SET Password = @P, MustChangePassword = 0 WHERE IdUsuario = @Id",
                new { P = newHash, Id = int.Parse(userId) });

            // Audit log
            await db.ExecuteAsync(
                @"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP)
                                    VALUES (GETDATE(), @Usuario, 'PASSWORD_ROTATED', 'MustChangePassword cleared', @IP)",
                new { Usuario = usuario, IP = ObtenerIpDelCliente() });

            // Clearing first removes the pending-rotation keys before the success message is
            // stored, so they cannot be reused.
            TempData.Clear();
            TempData["Mensaje"] = "Password actualizado. Inicia sesion con tu nuevo password.";
            // No cookie is issued; the user must log in again, and returnUrl is carried in the
            // encoded query string.
            return Redirect("/Account/Login?returnUrl=" + System.Net.WebUtility.UrlEncode(returnUrl));
        }

        [HttpGet("Logout")]
        [AllowAnonymous]
        public async Task<IActionResult> Logout()
        {
            // Logout is anonymous, so a request without a cookie still writes a LOGOUT row under
            // "Desconocido" and is redirected.
            string usuario = User.Identity?.Name ?? "Desconocido";
            string sessionToken = User.FindFirst("SessionToken")?.Value ?? string.Empty;

            // Registrar en auditoria
            string ipReal = ObtenerIpDelCliente();
            string connectionString = _config.GetSecureConnectionString("ConexionIBC") ?? string.Empty;
            // The connection is not opened explicitly; Dapper opens a closed connection for the
            // command and closes it after.
            using (var db = new SqlConnection(connectionString))
            {
                await db.ExecuteAsync(@"INSERT INTO ECP_LogAuditoria (Fecha, Usuario, Accion, Detalle, IP) 
                                        VALUES (GETDATE(), @Usuario, 'LOGOUT', 'Sesión cerrada', @IP)",
                    new { Usuario = usuario, IP = ipReal });
            }

            // Invalidar la sesión activa en el registry
            if (!string.IsNullOrEmpty(sessionToken))
            {
                // Only a cookie carrying a SessionToken claim retires a registry entry.
                _sessions.RegistrarLogout(sessionToken);
            }

            // Uses the same "Cookies" scheme as SignInAsync in Login, so the cookie issued there
            // is the one removed.
            await HttpContext.SignOutAsync("Cookies");
            return Redirect("/Account/Login");
        }

        // =============================================================================================================
        // Helpers Privados
        // =============================================================================================================
        private string ObtenerIpDelCliente()
        {
            // Order is CF-Connecting-IP, then X-Forwarded-For, then the socket address, then
            // "IP_Desconocida"; X-Forwarded-For is returned as its raw first value, which may be a
            // comma-separated list.
            return Request.Headers["CF-Connecting-IP"].FirstOrDefault() ??
                   Request.Headers["X-Forwarded-For"].FirstOrDefault() ??
                   HttpContext.Connection.RemoteIpAddress?.ToString() ??
                   "IP_Desconocida";
        }

        // =============================================================================================================
        // Verificacion de Password (para ventanas PIN en el Shell)
        // =============================================================================================================
        [HttpPost("VerifyPassword")]
        [Authorize]
        public async Task<IActionResult> VerifyPassword([FromForm] string password)
        {
            // Requires a cookie; the Name claim set at login is the lookup key.
            string usuario = User.Identity?.Name ?? string.Empty;
            if (string.IsNullOrWhiteSpace(usuario) || string.IsNullOrWhiteSpace(password) || password.Length < 6)
                return Json(new { ok = false });

            string connectionString = _config.GetSecureConnectionString("ConexionIBC") ?? string.Empty;
            using var db = new SqlConnection(connectionString);

            // Only active users match, so a deactivated user gets ok false even with the right
            // password.
            string? passHash = await db.ExecuteScalarAsync<string>(
                "SELECT Password FROM ECP_Usuarios WHERE Usuario = @user AND Activo = 1",
                new { user = usuario });

            bool valid = false;
            if (!string.IsNullOrEmpty(passHash) && passHash.StartsWith("$2"))
            {
                valid = BCrypt.Net.BCrypt.Verify(password, passHash);
            }

            // Returns only a JSON ok flag; no audit row is written and the failure counter is not
            // touched.
            return Json(new { ok = valid });
        }
        [AllowAnonymous]
        [HttpGet("ForgotPassword")]
        public IActionResult ForgotPassword()
        {
            return View();
        }

        [AllowAnonymous]
        [HttpPost("ForgotPassword")]
        public async Task<IActionResult> ForgotPassword(string email)
        {
            // Empty input is the only case that gets a specific message; every other outcome ends
            // in the same warning.
            if (string.IsNullOrWhiteSpace(email))
            {
                ViewBag.Error = "Ingresa tu correo asociado.";
                return View();
            }

            string connString = _config.GetSecureConnectionString("ConexionIBC") ?? "";
            using var db = new SqlConnection(connString);
            
            // Buscar el usuario por el email
            var reqUser = await db.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT IdUsuario, Usuario, NombreCompleto FROM ECP_Usuarios WHERE Email = @Email AND Activo = 1", 
                new { Email = email });

            // An unknown or inactive address gets the same warning as a sent email. If several
            // active rows share an address, only the first row returned gets a token.
            if (reqUser == null)
            {
                // Simulamos un resultado positivo por razones de seguridad, para no revelar correos válidos de usuarios
                ViewBag.Warning = "Si el correo está registrado en nuestro sistema, en breve recibirás un enlace mágico.";
                return View();
            }

            // Generar token único 
            string token = Guid.NewGuid().ToString("N");
            // Expiry uses local server time, which ResetPassword compares with DateTime.Now; the 2
            // hours match the text of the email.
            DateTime expiry = DateTime.Now.AddHours(2);

            // A new request overwrites any earlier token, so only the latest link is accepted.
            await db.ExecuteAsync(
                "UPDATE ECP_Usuarios SET ResetToken = @Token, ResetTokenExpiry = @Expiry WHERE IdUsuario = @Id", 
                new { Token = token, Expiry = expiry, Id = reqUser.IdUsuario });

            string baseUrl = (_config["AppSettings:PublicBaseUrl"] ?? "http://localhost:7279").TrimEnd('/');
            string magicLink = $"{baseUrl}/Account/ResetPassword?token={token}";
            
            var html = $"<p>Hola <b>{reqUser.NombreCompleto}</b>,</p>" +
                       $"<p>Has solicitado restablecer la contraseña de tu cuenta temporalmente. Haz clic en el siguiente enlace:</p>" +
                       $"<p><a href=\"{magicLink}\">{magicLink}</a></p>" +
                       $"<p>Este enlace expirará en 2 horas.</p>" +
                       $"<p><br/><i>Si tú no solicitaste esto, ignora este mensaje.</i></p>";

            try
            {
                // The first active SMTP account is used. Having none throws into the catch below
                // and shows the same generic message.
                var account = (await _emailService.GetAccountsAsync()).FirstOrDefault(a => a.IsActive);
                if (account == null)
                {
                    throw new Exception("No hay cuentas de correo SMTP configuradas activas.");
                }
                // The plain-text body is empty; the HTML carries the message.
                await _emailService.SendEmailAsync(account.AccountId, email, "Recuperación de Contraseña - Enlace Comercial Pro", "", html);
                ViewBag.Warning = "Si el correo está registrado en nuestro sistema, en breve recibirás un enlace mágico.";
            }
            catch (Exception)
            {
                // Send failures are swallowed and show the same text, so the page reveals neither
                // whether the address exists nor whether mail failed.
                ViewBag.Warning = "Si el correo está registrado en nuestro sistema, en breve recibirás un enlace mágico.";
            }

            return View();
        }

        [AllowAnonymous]
        [HttpGet("ResetPassword")]
        public async Task<IActionResult> ResetPassword(string token)
        {
            // A blank token goes to Login without touching the database.
            if (string.IsNullOrWhiteSpace(token))
                return RedirectToAction("Login");

            string connString = _config.GetSecureConnectionString("ConexionIBC") ?? "";
            using var db = new SqlConnection(connString);

            var reqUser = await db.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT IdUsuario, ResetTokenExpiry FROM ECP_Usuarios WHERE ResetToken = @Token AND Activo = 1", 
                new { Token = token });

            // An unknown, inactive or expired token renders the Login view with an error rather
            // than redirecting, so the address bar stays on ResetPassword.
            if (reqUser == null || reqUser.ResetTokenExpiry == null || (DateTime)reqUser.ResetTokenExpiry < DateTime.Now)
            {
                ViewBag.Error = "El enlace mágico es inválido o ya ha expirado (duración 2 horas). Por favor, solicita uno nuevo.";
                return View("Login");
            }

            // The token is handed to the form so the POST can send it back.
            ViewBag.Token = token;
            return View();
        }

        [AllowAnonymous]
        [HttpPost("ResetPassword")]
        public async Task<IActionResult> ResetPassword(string token, string password)
        {
            if (string.IsNullOrWhiteSpace(token) || string.IsNullOrWhiteSpace(password))
                return RedirectToAction("Login");

            string connString = _config.GetSecureConnectionString("ConexionIBC") ?? "";
            using var db = new SqlConnection(connString);

            var reqUser = await db.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT IdUsuario, ResetTokenExpiry FROM ECP_Usuarios WHERE ResetToken = @Token AND Activo = 1", 
                new { Token = token });

            // The token is checked again on POST, since the GET check does not carry over to the
            // form submission.
            if (reqUser == null || reqUser.ResetTokenExpiry == null || (DateTime)reqUser.ResetTokenExpiry < DateTime.Now)
            {
                ViewBag.Error = "El enlace mágico es inválido o ya ha expirado (duración 2 horas). Por favor, solicita uno nuevo.";
                return View("Login");
            }

            // Same policy as ChangePassword: min 8 chars + al menos 1 letra + 1 dígito + 1 símbolo.
            if (password.Length < 8 || !Regex.IsMatch(password, @"[A-Za-z]") || !Regex.IsMatch(password, @"\d") || !Regex.IsMatch(password, @"[^A-Za-z0-9]"))
            {
                ViewBag.Error = "El password debe tener al menos 8 caracteres, 1 letra, 1 numero y 1 simbolo (ej. ! @ # $ %).";
                ViewBag.Token = token;
                return View();
            }

            // Guardar el nuevo password hasheado con BCrypt y limpiar token y bloqueos
            string tempHash = BCrypt.Net.BCrypt.HashPassword(password);

            // One UPDATE stores the new hash, clears the token so the link works once, and lifts
            // any lockout so a locked user can log in at once; MustChangePassword is left as it
            // was.
            await db.ExecuteAsync(
                "UPDATE ECP_Usuarios SET Password = @Pass, ResetToken = NULL, ResetTokenExpiry = NULL, IntentosFallidos = 0, BloqueadoHasta = NULL WHERE IdUsuario = @Id", 
                new { Pass = tempHash, Id = reqUser.IdUsuario });

            ViewBag.Warning = "✅ Tu contraseña ha sido restablecida exitosamente. Ahora puedes iniciar sesión con tu nueva clave.";
            // Shows the Login view directly with the success warning instead of redirecting.
            return View("Login");
        }
    }
}
