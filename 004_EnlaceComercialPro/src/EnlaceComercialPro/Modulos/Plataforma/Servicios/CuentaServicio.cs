/*
 * Runs a stepwise sign-in against SQL Server and the password-reset flow around it. IniciarAsync
 * opens one connection, loads the user and audits each outcome through Despacho.AuditarConIpAsync. It then stops
 * with a failure result, hands back a pending step (CambiarClave, Enrolar2FA, Reto2FA), or returns
 * Completo with claims and a target company. CambiarClaveForzadaAsync finishes the forced-change
 * step. SolicitarRestablecimientoAsync stores a transformed reset token and mails the raw one,
 * which TokenVigenteAsync and RestablecerAsync transform the same way to find the row. Each method
 * reads Cadena afresh, so calls share no connection.
 */
using BCrypt.Net;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using System.Security.Claims;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Autenticación y sesión: login por pasos (contraseña, cambio forzado, 2FA),
/// recuperación de contraseña por correo y cierre de sesión. La cadena de conexión se toma de
/// la configuración del propio servicio.</summary>
public sealed class CuentaServicio
{
    private readonly IConfiguration _config;
    private readonly EnlaceComercialPro.Services.ILicenseService _licencia;
    private readonly EnlaceComercialPro.Services.IEmpresaDiscoveryService _discovery;
    /// <summary>
    /// Kept so the background mail send can open its own DI scope after the request that started it
    /// is gone.
    /// </summary>
    private readonly IServiceScopeFactory _scopeFactory;
    public CuentaServicio(IConfiguration config, ILicenseService licencia, IEmpresaDiscoveryService discovery, IServiceScopeFactory scopeFactory)
    {
        _config = config;
        _licencia = licencia;
        _discovery = discovery;
        _scopeFactory = scopeFactory;
    }

    /// <summary>
    /// Re-read from configuration on every access and never null: a null from Despacho.ValorConfiguracion becomes an
    /// empty string.
    /// </summary>
    public string Cadena => Despacho.ValorConfiguracion(_config, nsj.dltz(8945), 1) ?? string.Empty;
    /// <summary>
    /// False unless the setting parses as a boolean true; "True" gives true, while "yes" or a
    /// missing key gives false.
    /// </summary>
    private bool DosFactoresObligatorioAdmins => bool.TryParse(_config[nsj.dltz(16629)], out var v) && v;

    /// <summary>Paso 1: valida usuario y contraseña y arma la identidad, o indica el paso
    /// pendiente (cambio de clave o 2FA).</summary>
    /// <param name="destinoSeguro">URL interna a la que entrar tras el login (vacía = sin destino).</param>
    public async Task<ResultadoLogin> IniciarAsync(string usuario, string password, string destinoSeguro, string ip, HttpRequest request)
    {
        var cadena = Cadena;
        if (Despacho.ReglaTexto(cadena, 0))
            return Despacho.ResultadoLoginFallido(nsj.dltz(16637), 0);
        using var conn = new SqlConnection(cadena);
        await conn.OpenAsync();
        var u = await Despacho.UsuarioLoginAsync(conn, usuario, 0);
        // A user whose role matches this Despacho.ReglaTexto test is handled exactly like an unknown user.
        if (u != null && Despacho.ReglaTexto(u.Rol, (int)nsh.dltr(1292))) u = null;
        if (u == null)
        {
            await Despacho.AuditarConIpAsync(conn, usuario ?? nsj.dltz(10783), nsj.dltz(16638), nsj.dltz(16639), ip, 1);
            // The unknown-user, locked, Despacho.ApartarIntentoLoginAsync-rejected and wrong-password paths all return
            // Despacho.ResultadoLoginFallido on the same message key, so the caller cannot tell them apart; only the
            // audit detail differs.
            return Despacho.ResultadoLoginFallido(nsj.dltz(16640), 1);
        }
        if (u.BloqueadoHasta is { } blk && Despacho.CompararFechas(blk, Despacho.AhoraLocal(0), 1))
        {
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16641), nsj.dltz(16642), ip, 1);
            return Despacho.ResultadoLoginFallido(nsj.dltz(16640), 1);
        }
        var existe = u.IdUsuario;
        // Runs after the lock test and before the password is verified, so a refused account never
        // reaches the hash check.
        if (!await Despacho.ApartarIntentoLoginAsync(conn, existe, 4))
        {
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16641), nsj.dltz(16643), ip, 1);
            return Despacho.ResultadoLoginFallido(nsj.dltz(16640), 1);
        }
        var valido = false;
        // The hash is verified only for an active account whose stored password starts with the
        // expected prefix key; in every other case valido stays false.
        if (u.Activo.GetValueOrDefault() && !Despacho.ReglaTexto(u.Password, 0) && u.Password.StartsWith(nsj.dltz(16631)))
            valido = Despacho.VerificarHashBcrypt(password, u.Password, false, HashType.SHA384, 0);
        if (!valido)
        {
            // Despacho.ConfirmarFalloLoginAsync returns the attempt count and a lock flag; both go into the audit detail,
            // e.g. count 3 with the flag set appends the extra lock text.
            var (intentos, bloq) = await Despacho.ConfirmarFalloLoginAsync(conn, existe, 0);
            var detalleFallo = Despacho.ConcatenarTexto(nsj.dltz(16644) + intentos, bloq ? nsj.dltz(16645) : "", 0);
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16638), detalleFallo, ip, 1);
            return Despacho.ResultadoLoginFallido(nsj.dltz(16640), 1);
        }
        // Reached only after a correct password, before any later step can still stop the login.
        await Despacho.LimpiarIntentosLoginAsync(conn, existe, (int)nsh.dltr(30));
        // Banderas de seguridad de la cuenta: MustChange, Stamp, Totp.
        var mustChange = false;
        var totp = false;
        var stamp = "";
        try
        {
            // If this read returns null, the initial values (no forced change, no TOTP, empty
            // stamp) are kept; if it throws, the login ends with that exception.
            var b = await Despacho.BanderasLoginAsync(conn, existe, 0);
            if (b != null) { mustChange = b.MustChange; stamp = b.Stamp ?? ""; totp = b.Totp; }
        }
        catch { throw; }
        if (Despacho.ReglaTexto(stamp, 0))
        {
            try
            {
                // A stamp is fetched only when the flags gave none; Despacho.InvalidarSesionCache is called right
                // after, and any failure leaves the stamp as it was.
                stamp = await Despacho.TextoDeUsuarioAsync(conn, existe, 1);
                Despacho.InvalidarSesionCache(existe, 2);
            }
            catch { }
        }
        if (mustChange)
        {
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16646), nsj.dltz(16647), ip, 1);
            // Returns before the license, company and 2FA checks; the caller must finish
            // CambiarClaveForzadaAsync before another attempt gets further.
            return new ResultadoLogin { Paso = PasoLogin.CambiarClave, IdUsuario = existe, Usuario = usuario, Destino = destinoSeguro };
        }
        // The license checks run only when Despacho.TextosDistintos holds for the lowercased name and this key.
        if (Despacho.TextosDistintos(usuario.ToLower(), nsj.dltz(5702), 0))
        {
            var lic = _licencia.GetCachedLicense();
            if (!lic.IsValid)
                return Despacho.ResultadoLoginFallido(Despacho.ConcatenarTexto(nsj.dltz(16648), lic.Message, 0), 0);
            int usuariosActuales;
            try
            {
                usuariosActuales = await _licencia.GetCurrentUserCountAsync();
            }
            catch (Exception) { return Despacho.ResultadoLoginFallido(nsj.dltz(16649), 0); }
            // A cap of 0 means no limit; with MaxUsers 10, a count of 11 is refused and 10 passes,
            // since the comparison is strict.
            if (usuariosActuales > lic.MaxUsers && lic.MaxUsers > 0)
                return Despacho.ResultadoLoginFallido(nsj.dltz(16650) + lic.MaxUsers + nsj.dltz(16651), 0);
        }
        // From here on the stored form of the name is used in claims and audit rows instead of the
        // typed one.
        if (!Despacho.ReglaTexto(u.Usuario, 1)) usuario = u.Usuario;
        var nombreCompleto = u.NombreCompleto ?? usuario;
        var rol = u.Rol ?? nsj.dltz(4130);
        var detalleAcceso = nsj.dltz(16652) + rol + nsj.dltz(16653) + ip + nsj.dltz(8915);

        // Dispositivo recordado: con TOTP activo, se omite el reto si el navegador ya es de confianza.
        var dispositivoRecordado = totp && Despacho.DiasDispositivoConfianza(_config, 0) > 0;
        if (dispositivoRecordado)
            dispositivoRecordado = await Despacho.DispositivoConfiableAsync(cadena, request, usuario, Despacho.RecortarTexto(u.Password, (int)nsh.dltr(3672)), 0);
        if (dispositivoRecordado)
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16654), nsj.dltz(16655), ip, 1);

        var dosFactoresAdmins = DosFactoresObligatorioAdmins;
        var esAdmin = Despacho.ReglaTexto(rol, (int)nsh.dltr(1293));
        // Parsed as (totp && !dispositivoRecordado) || (dosFactoresAdmins & esAdmin); with TOTP on
        // and no remembered device it is true whatever the role. It only selects the audit event;
        // the returns below decide the actual step.
        var requiere2FA = totp && !dispositivoRecordado || dosFactoresAdmins & esAdmin;
        await Despacho.AuditarConIpAsync(conn, usuario, requiere2FA ? nsj.dltz(16657) : nsj.dltz(16656),
            requiere2FA ? Despacho.ConcatenarTexto(detalleAcceso, nsj.dltz(16658), 0) : detalleAcceso, ip, 1);

        var permisos = Despacho.RecortarTexto(u.Permisos, (int)nsh.dltr(5048));
        var empresaNombre = u.EmpresaNombre ?? _config[nsj.dltz(9135)] ?? nsj.dltz(4565);
        var idEmpleado = u.BusinessEntityID?.ToString() ?? nsj.dltz(2637);
        var sessionToken = Despacho.NuevoGuid(0).ToString(nsj.dltz(8614));
        var idGerente = nsj.dltz(2638);
        try
        {
            // The default identifier stays in place unless a positive value comes back without an
            // exception.
            var g = await Despacho.SucursalUsuarioAsync(conn, existe, 0);
            if (g.HasValue && g.Value > 0) idGerente = g.Value.ToString();
        }
        catch { }

        // This call is not wrapped in try, so a failure here ends the login with an exception; the
        // locales lookups below fall back to empty strings.
        var empresasAsignadas = await Despacho.EmpresasDeUsuarioAsync(conn, existe, 0);
        var empresas = Despacho.UnirTextos(nsj.dltz(5333), empresasAsignadas, 0);
        var empresaDefault = u.EmpresaDefault;
        var localesCsv = "";
        try
        {
            localesCsv = Despacho.UnirTextos(nsj.dltz(5333), await Despacho.EmpresasDeUsuarioAsync(conn, existe, 1), 0);
        }
        catch { }
        var localesAsignados = "";
        try
        {
            localesAsignados = Despacho.UnirTextos(nsj.dltz(5333), await Despacho.EmpresasContabAsignadasAsync(_config, existe, 0), 0);
        }
        catch { }
        // Administrador: recibe todas las empresas activas del catálogo.
        if (esAdmin)
        {
            try
            {
                // Catalog names are filtered, made distinct with the Despacho.ComparadorTextos comparer and replace
                // the assigned list only when at least one remains.
                var todas = (await _discovery.ListarEmpresasAsync(false)).Select(e => e.DbName).Where(n => !Despacho.ReglaTexto(n, 1)).Distinct(Despacho.ComparadorTextos(0)).ToList();
                if (todas.Count > 0)
                {
                    empresasAsignadas = todas;
                    empresas = Despacho.UnirTextos(nsj.dltz(5333), todas, 0);
                    if (Despacho.ReglaTexto(empresaDefault, 1)) empresaDefault = todas[0];
                }
            }
            catch { }
        }
        var empresaToken = "";
        try
        {
            // Without a value, or on an exception, empresaToken stays empty.
            var m = await Despacho.PerfilEsInternoAsync(conn, rol, 0);
            if (m.HasValue)
                empresaToken = m.Value ? nsj.dltz(2638) : nsj.dltz(2637);
        }
        catch { }

        var claims = new List<Claim>
        {
            new Claim(nsj.dltz(11039), usuario),
            new Claim(nsj.dltz(6182), nombreCompleto),
            new Claim(nsj.dltz(4722), rol),
            new Claim(nsj.dltz(4968), permisos),
            new Claim(nsj.dltz(11040), empresaToken),
            new Claim(nsj.dltz(4564), empresaNombre),
            new Claim(nsj.dltz(4569), idEmpleado),
            new Claim(nsj.dltz(8535), existe.ToString()),
            new Claim(nsj.dltz(8950), empresas),
            new Claim(nsj.dltz(11041), localesCsv),
            new Claim(nsj.dltz(11279), localesAsignados)
        };
        // Added after the initializer so a null default still yields a claim with an empty value.
        claims.Add(new Claim(nsj.dltz(6397), empresaDefault ?? ""));
        claims.Add(new Claim(nsj.dltz(11042), sessionToken));
        claims.Add(new Claim(nsj.dltz(11044), idGerente));
        claims.Add(new Claim(nsj.dltz(11045), stamp));

        var esManager = Despacho.ReglaTexto(rol, (int)nsh.dltr(1290));
        if (esManager) claims.Add(new Claim(nsj.dltz(16659), idEmpleado));
        // Managers always go to the fixed destination key and ignore destinoSeguro.
        var destino = esManager ? nsj.dltz(16435) : destinoSeguro;
        // Contexto por defecto para las operaciones por empresa: el default del usuario o la primera asignada.
        var empresaDestino = empresaDefault;
        // Falls back to the first assigned company; with none assigned FirstOrDefault gives null.
        if (Despacho.ReglaTexto(empresaDestino, 1)) empresaDestino = empresasAsignadas.FirstOrDefault();

        // Despacho.SinComercialPermitido decides whether this role, token and locale mix may sign in with no company; if
        // not, and none was found, the login is refused and audited.
        var accesoSinEmpresa = Despacho.SinComercialPermitido(empresaDestino, rol, empresaToken, localesCsv, localesAsignados, 0);
        if (Despacho.ReglaTexto(empresaDestino, 1) && !accesoSinEmpresa)
        {
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16660), nsj.dltz(16661), ip, 1);
            return Despacho.ResultadoLoginFallido(nsj.dltz(16662), 0);
        }
        if (esManager)
            claims.Add(new Claim(nsj.dltz(8961), empresaDestino));
        if (Despacho.TextosDistintos(rol, empresaToken, (int)nsh.dltr(31)))
            claims.Add(new Claim(nsj.dltz(8960), empresaDestino));
        // Both operands are evaluated; the result is true only when there is no company and access
        // without one was granted.
        bool sinComercial = Despacho.ReglaTexto(empresaDestino, 1) & accesoSinEmpresa;

        // 2FA por TOTP: obligatorio para administradores si así se configura, o por cuenta.
        if (dosFactoresAdmins & esAdmin && !totp)
        {
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16663), nsj.dltz(16664), ip, 1);
            // Enrolment and challenge results carry the claims already built, so the later step
            // does not have to repeat the lookups above.
            return new ResultadoLogin { Paso = PasoLogin.Enrolar2FA, IdUsuario = existe, Usuario = usuario, Claims = claims, SinComercial = sinComercial, Destino = destino };
        }
        if (totp && !dispositivoRecordado)
        {
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16665), nsj.dltz(16666), ip, 1);
            return new ResultadoLogin { Paso = PasoLogin.Reto2FA, IdUsuario = existe, Usuario = usuario, Claims = claims, SinComercial = sinComercial, Destino = destino };
        }
        // Reached only on the Completo path, after every other step has passed.
        await Despacho.LimpiarIntentosLoginAsync(conn, existe, (int)nsh.dltr(31));
        return new ResultadoLogin
        {
            Paso = PasoLogin.Completo, IdUsuario = existe, Usuario = usuario, Nombre = nombreCompleto,
            Rol = rol, SessionToken = sessionToken, Claims = claims, EmpresaDestino = empresaDestino,
            SinComercial = sinComercial, Destino = destino
        };
    }

    /// <summary>Paso 2: cambio de contraseña forzado. Valida la robustez y la confirmación,
    /// rechaza repetir la contraseña actual y registra el cambio.</summary>
    public async Task<(EstadoClave Estado, string? Mensaje)> CambiarClaveForzadaAsync(int idUsuario, string usuario,
        string nueva, string confirmacion, string ip)
    {
        // Strength and confirmation are checked before any connection is opened.
        if (!ReglasContrasena.EsValida(nueva, out var motivo))
            return (EstadoClave.Rechazada, motivo);
        // Rejected when Despacho.TextosDistintos holds for the new value and its confirmation.
        if (Despacho.TextosDistintos(nueva, confirmacion, 0))
            return (EstadoClave.Rechazada, nsj.dltz(16630));
        using var conn = new SqlConnection(Cadena);
        await conn.OpenAsync();
        var hashActual = await Despacho.TextoDeUsuarioAsync(conn, idUsuario, 0);
        // With no stored hash the user is treated as unauthorized rather than rejected.
        if (Despacho.ReglaTexto(hashActual, 0))
            return (EstadoClave.SinAutorizacion, null);
        // Reuse is detected only for hashes with the expected prefix; other stored formats skip
        // this test.
        if (hashActual.StartsWith(nsj.dltz(16631)) && Despacho.VerificarHashBcrypt(nueva, hashActual, false, HashType.SHA384, 0))
            return (EstadoClave.Rechazada, nsj.dltz(16632));
        var n = await Despacho.CambiarClaveForzadaAsync(conn, idUsuario, Despacho.RecortarTexto(nueva, (int)nsh.dltr(19)), 0);
        // Called before the row count is checked, so it runs whether or not the update matched.
        Despacho.InvalidarSesionCache(idUsuario, 2);
        // Any count other than exactly one row updated is reported as unauthorized, and no audit
        // row is written.
        if (n != 1)
            return (EstadoClave.SinAutorizacion, null);
        await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16633), nsj.dltz(16634), ip, 1);
        return (EstadoClave.Hecho, null);
    }

    /// <summary>Cierra la sesión (registro de auditoría; la cookie se limpia fuera).</summary>
    public async Task CerrarSesionAsync(string? usuario, string? idUsuarioClaim, string ip)
    {
        var cadena = Cadena;
        if (Despacho.ReglaTexto(cadena, 0))
            return;
        using var conn = new SqlConnection(cadena);
        try
        {
            // The audit write, Despacho.EscribirConTextoAsync and the cache call share one try, so a failure stops the
            // rest silently and logout never throws.
            await Despacho.AuditarConIpAsync(conn, usuario, nsj.dltz(16635), nsj.dltz(16636), ip, 1);
            await Despacho.EscribirConTextoAsync(conn, usuario, 1);
            // e.g. "42" goes to Despacho.InvalidarSesionCache(42, 2); null, "abc" or "0" go to Despacho.LimpiarSesionesCache instead.
            if (int.TryParse(idUsuarioClaim, out var idU) && idU > 0)
                Despacho.InvalidarSesionCache(idU, 2);
            else
                Despacho.LimpiarSesionesCache((int)nsh.dltr(32));
        }
        catch { }
    }

    /// <summary>Recuperación de contraseña: no revela si el correo existe; si existe, genera un
    /// token con vigencia y envía el enlace.</summary>
    public async Task SolicitarRestablecimientoAsync(string email, Func<string> urlBase)
    {
        using var conn = new SqlConnection(Cadena);
        var u = await Despacho.UsuarioPorCorreoAsync(conn, email, 0);
        // Returns silently when no user matches, so the caller sees the same outcome either way.
        if (u == null) return;
        var token = Despacho.TextoDeEntorno((int)nsh.dltr(58));
        // Only the transformed token is stored; the raw one goes into the link, and the later
        // lookups apply the same Despacho.RecortarTexto key to match it.
        await Despacho.GuardarTokenResetAsync(conn, u.IdUsuario, Despacho.RecortarTexto(token, (int)nsh.dltr(5498)),
            Despacho.AhoraLocal(0).AddHours(System.BitConverter.Int64BitsToDouble(nsh.dltr(5363))), 0);
        var link = Despacho.TextoDeTresTextos(urlBase().TrimEnd((char)(int)nsh.dltr(1352)), nsj.dltz(16668), token, 0);
        var nombreUsr = u.NombreCompleto ?? "";
        var providerNombre = Despacho.RecortarTexto(nombreUsr, (int)nsh.dltr(1293));
        var html = nsj.dltz(15326) +
                   providerNombre + nsj.dltz(16669) + link +
                   nsj.dltz(2823) + link + nsj.dltz(16670);
        var asunto = nsj.dltz(16671);
        // Copied into a local so the delegate captures the factory rather than the service
        // instance.
        var scopeFactory = _scopeFactory;
        // Envío en segundo plano, en un scope propio; el resultado se ignora a propósito.
        Despacho.EjecutarEnSegundoPlano(async () =>
        {
            try
            {
                using var scope = scopeFactory.CreateScope();
                // Both mail services are resolved from the new scope, so they live only as long as
                // this send.
                var mail = scope.ServiceProvider.GetRequiredService<ISystemMailRelay>();
                var smtp = scope.ServiceProvider.GetRequiredService<SmtpEmailService>();
                var ok = false;
                // Tried in order: relay, then SMTP as the system sender, then the first active
                // account; each later one runs only when the previous one failed or threw.
                try { ok = await mail.EnviarResetAsync(email, link, nombreUsr); }
                catch { }
                if (!ok)
                {
                    try { ok = await smtp.EnviarComoSistemaAsync(email, asunto, html); }
                    catch { }
                    if (!ok)
                    {
                        // Último recurso: primera cuenta activa.
                        try
                        {
                            // Sent only if an active account exists; otherwise the mail is dropped
                            // without notice.
                            var cuenta = (await smtp.GetAccountsAsync()).FirstOrDefault(a => a.IsActive);
                            if (cuenta != null)
                                await smtp.SendEmailAsync(cuenta.AccountId, email, asunto, "", html);
                        }
                        catch { }
                    }
                }
            }
            catch
            {
            }
        }, 0);
    }

    /// <summary>¿El enlace de recuperación es válido y vigente?</summary>
    public async Task<bool> TokenVigenteAsync(string token)
    {
        using var conn = new SqlConnection(Cadena);
        var t = await Despacho.TokenResetAsync(conn, Despacho.RecortarTexto(token, (int)nsh.dltr(5498)), 0);
        // False for an unknown token and for one whose expiry fails the Despacho.ReglaFechaVigente comparison
        // against Despacho.AhoraLocal.
        return t != null && Despacho.ReglaFechaVigente(t.ResetTokenExpiry, Despacho.AhoraLocal(0), 0);
    }

    /// <summary>Define la nueva contraseña con el token: token válido y vigente y contraseña
    /// robusta.</summary>
    public async Task<(EstadoClave Estado, string? Mensaje)> RestablecerAsync(string token, string password)
    {
        using var conn = new SqlConnection(Cadena);
        var rstTok = Despacho.RecortarTexto(token, (int)nsh.dltr(5498));
        var t = await Despacho.TokenResetAsync(conn, rstTok, 0);
        // The token is checked before password strength, so an invalid link gets this answer even
        // for a weak password.
        if (t == null || !Despacho.ReglaFechaVigente(t.ResetTokenExpiry, Despacho.AhoraLocal(0), 0))
            return (EstadoClave.SinAutorizacion, nsj.dltz(16667));
        if (!ReglasContrasena.EsValida(password, out var motivo))
            return (EstadoClave.Rechazada, motivo);
        // The update takes both the user id and the transformed token, and anything other than one
        // row changed returns the same message as an expired link.
        var n = await Despacho.RestablecerClaveAsync(conn, t.IdUsuario, rstTok, Despacho.RecortarTexto(password, (int)nsh.dltr(19)), 0);
        if (n != 1)
            return (EstadoClave.SinAutorizacion, nsj.dltz(16667));
        // Unlike the forced change, Despacho.InvalidarSesionCache runs here only after a successful update.
        Despacho.InvalidarSesionCache(t.IdUsuario, 2);
        return (EstadoClave.Hecho, null);
    }
}
