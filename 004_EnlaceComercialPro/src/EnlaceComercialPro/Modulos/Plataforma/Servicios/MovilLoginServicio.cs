/*
 * Authenticates mobile app users against the shared user database and answers with either a
 * refresh token plus profile or an error message and a flag telling the app whether to ask for a
 * one-time code. LoginAsync runs a fixed chain: resolve an alias to a main or alternate account,
 * check lockouts and the BCrypt hash, vet the profile, licence and optional TOTP, then register
 * the phone and hand back a plaintext refresh token. One connection and the ids found along the
 * way live in LoginMovilState, which its helpers use to count failures or clear attempts. The
 * other public methods list the user's companies and flags, reload the profile or revoke a phone's
 * session.
 */
using System.Security.Cryptography;
using BCrypt.Net;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Movil;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Autenticacion para la app movil de choferes y empleados. Reutiliza la tabla <c>Usuario</c>
/// y el mismo control de intentos fallidos que la web; usa <see cref="ITotp2FAService"/>
/// para las cuentas con TOTP.
/// </summary>
public sealed class MovilLoginServicio
{
    /// <summary>
    /// Injected collaborators: configuration supplies the connection string and the 2FA flag; the
    /// registry maps company ids to display names.
    /// </summary>
    private readonly IConfiguration _cfg;
    private readonly ILicenseService _license;
    private readonly ITotp2FAService _totp;
    private readonly BridgePoolRegistry _registry; // pool de empresas -> Nombre (catalogo interno)

    public MovilLoginServicio(IConfiguration cfg, ILicenseService license, ITotp2FAService totp, BridgePoolRegistry registry)
    {
        _cfg = cfg;
        _license = license;
        _totp = totp;
        _registry = registry;
    }

    /// <summary>
    /// Case-insensitive lookup, output in the order of info.Empresas. A company with no registry
    /// entry or a blank DisplayName keeps its id as name, e.g. id "ab" with registry entry "AB" and
    /// empty name yields ("ab","ab"). Two registry entries whose ids differ only by case make
    /// ToDictionary throw.
    /// </summary>
    public List<(string IdEmpresa, string Nombre)> Empresas(MovilUsuarioInfo info)
    {
        var pool = _registry.GetAll().ToDictionary(e => e.EmpresaId, e => e, StringComparer.OrdinalIgnoreCase);
        return info.Empresas
            .Select(id => (IdEmpresa: id, Nombre: pool.TryGetValue(id, out var m) && !string.IsNullOrWhiteSpace(m.DisplayName) ? m.DisplayName : id))
            .ToList();
    }

    public static object Modulos(MovilUsuarioInfo info)
    {
        // Entries are trimmed and empties dropped, but matching below is exact and case-sensitive.
        // For example "asistencias, gasolinas.recepcion" sets asistencias and recepcion true and
        // gasolinas false: a prefix does not grant its sub-permissions.
        var p = info.Permisos.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        return new
        {
            choferes = info.EsChofer,
            empleados = info.EsEmpleado,
            admin = info.EsAdmin,
            rol = info.Rol,
            asistencias = p.Contains("asistencias"),
            gasolinas = p.Contains("gasolinas"),
            choferCrud = p.Contains("choferes.ed"),
            proveedores = p.Contains("proveedores.ed"),
            productos = p.Contains("productos.ed"),
            recepcion = p.Contains("gasolinas.recepcion"),
            expediente = p.Contains("gasolinas.expediente"),
            ajustesDias = p.Contains("gasolinas.ajustes_dias"),
            guiaCompras = p.Contains("gasolinas.guia_compras"),
            avisosPlan = p.Contains("plan.avisos"),
            visorSatelital = p.Contains("visor_satelital"),
            mensajes = p.Contains("mensajes"),
            ordenes = p.Contains("ordenes"),
            catalogos = p.Contains("catalogos"),
        };
    }

    public async Task<MovilUsuarioInfo?> PerfilAsync(int idUsuario)
    {
        // Opens a fresh connection per call; the profile comes back exactly as CargarUsuarioAsync
        // builds it.
        using var db = new SqlConnection(_cfg.GetConnectionString(CN.Usuarios));
        await db.OpenAsync();
        return await MovilAuth.CargarUsuarioAsync(db, idUsuario, _registry, _cfg);
    }

    /// <summary>Revoca la sesion del dispositivo (panel movil > cerrar sesion del telefono).</summary>
    public async Task CerrarSesionAsync(int dispositivoId, string usuario)
    {
        using var db = new SqlConnection(_cfg.GetConnectionString(CN.Usuarios));
        await MovilAuth.RevocarDispositivoAsync(db, dispositivoId, usuario);
        // Runs after the database revocation, so the phone's token is dropped in memory too and
        // stops working before any later refresh.
        MovilWatcherGestor.RevocarToken(dispositivoId);
    }

    /// <summary>
    /// Resultado del login con error accionable para la app.
    /// </summary>
    public async Task<ResultadoLoginMovil> LoginAsync(MovilLoginReq req, string ip)
    {
        // A null request counts as empty credentials. The user name is trimmed but the password is
        // used exactly as sent.
        var usuarioIn = (req?.Usuario ?? "").Trim();
        var password  = req?.Password ?? "";
        // Malformed input is refused before any connection is opened, with the same message used
        // for unknown users and wrong passwords.
        if (!MovilAuth.CredencialesBienFormadas(usuarioIn, password)) return ResultadoLoginMovil.Error(nsj.dltz(16640), false);

        var cnLogin = _cfg.GetConnectionString(CN.Usuarios);
        if (string.IsNullOrEmpty(cnLogin))
            return ResultadoLoginMovil.Error(nsj.dltz(17206), false);
        // The holder owns the connection for the whole login and collects the effective and
        // alternate account ids.
        var holder = new LoginMovilState(new(cnLogin));
        try
        {
            await holder.Db.OpenAsync();

            // Resolucion de cuenta: un alias se traduce a la cuenta principal o a la alterna
            // segun cual exista; si quedan ambas posibles, la alterna se prueba aparte.
            var cuentaAlterna = "";
            // Only an alias that is not itself an existing user is translated. If the main account
            // is missing and the alternate exists, the alternate is used directly. Otherwise the
            // main account is used and a non-empty alternate is remembered for a separate password
            // test. Example: main P exists, alternate A too, so usuarioIn becomes P and
            // cuentaAlterna A.
            if (MovilAuth.EsAliasCuenta(usuarioIn))
            {
                var principal = MovilAuth.UsuarioPrincipal(usuarioIn);
                if (principal.Length > 0 && !await MovilAuth.ExisteUsuarioAsync(holder.Db, usuarioIn))
                {
                    var alterno = MovilAuth.UsuarioAlterno(usuarioIn);
                    var usarAlterno = alterno.Length > 0
                        && !await MovilAuth.ExisteUsuarioAsync(holder.Db, principal)
                        && await MovilAuth.ExisteUsuarioAsync(holder.Db, alterno);
                    usuarioIn = usarAlterno ? alterno : principal;
                    if (usuarioIn == principal && alterno.Length > 0) cuentaAlterna = alterno;
                }
            }

            // Zero means no alternate failed; RegistrarFalloAlternoAsync relies on this.
            holder.IdAltNoCoincide = 0;
            if (cuentaAlterna.Length > 0)
            {
                var alt = await MovilAuth.BuscarCuentaAsync(holder.Db, cuentaAlterna);
                var hashAlt = alt?.Password ?? "";
                // The alternate is tested only if it is active, not temporarily blocked, its hash
                // has the expected prefix and its lockout allows a try. A match clears its
                // attempts and makes it the login account. A mismatch records its id so any later
                // failure also counts against it.
                if (alt != null && alt.Activo && !(alt.BloqueadoHasta is { } bhAlt && bhAlt > DateTime.Now)
                    && hashAlt.StartsWith(nsj.dltz(16631)) && await LoginLockout.PuedeIntentarAsync(holder.Db, alt.IdUsuario))
                {
                    var altValido = BCrypt.Net.BCrypt.Verify(password, hashAlt);
                    if (altValido)
                    {
                        await LoginLockout.LimpiarIntentosAsync(holder.Db, alt.IdUsuario);
                        usuarioIn = cuentaAlterna;
                    }
                    else holder.IdAltNoCoincide = alt.IdUsuario;
                }
            }

            var ma = await MovilAuth.BuscarCuentaAsync(holder.Db, usuarioIn);
            // Unknown user: audited, the alternate failure is charged, and the reply matches the
            // wrong-password one.
            if (ma is null)
            {
                await holder.RegistrarFalloAlternoAsync();
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17207), nsj.dltz(16639), ip);
                return ResultadoLoginMovil.Error(nsj.dltz(16640), false);
            }
            holder.IdUsuario = ma.IdUsuario;

            // BloqueadoHasta is compared with local time, so a block lifts once that moment
            // passes.
            if (ma.BloqueadoHasta is { } _bh && _bh > DateTime.Now)
            {
                await holder.RegistrarFalloAlternoAsync();
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17208), nsj.dltz(16642), ip);
                return ResultadoLoginMovil.Error(nsj.dltz(16640), false);
            }

            // Lockout check separate from the stored block, also answered with the generic
            // message.
            if (!await LoginLockout.PuedeIntentarAsync(holder.Db, holder.IdUsuario))
            {
                await holder.RegistrarFalloAlternoAsync();
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17208), nsj.dltz(16643), ip);
                return ResultadoLoginMovil.Error(nsj.dltz(16640), false);
            }

            var stored = ma.Password ?? "";
            // Short-circuits: inactive accounts and hashes without the prefix never reach Verify.
            // Each case still counts a failed attempt on this account.
            if (!ma.Activo || !stored.StartsWith(nsj.dltz(16631)) || !BCrypt.Net.BCrypt.Verify(password, stored))
            {
                await BitacoraFalloAsync(holder.Db, holder.IdUsuario, usuarioIn, ip, nsj.dltz(17209));
                await holder.RegistrarFalloAlternoAsync();
                return ResultadoLoginMovil.Error(nsj.dltz(16640), false);
            }

            // From here the password is correct. Every refusal goes through RechazarAsync, which
            // clears attempts so a valid password never builds toward a lockout.
            if (ma.MustChange)
            {
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17210), nsj.dltz(17211), ip);
                return await holder.RechazarAsync(nsj.dltz(17212));
            }

            var info = await MovilAuth.CargarUsuarioAsync(holder.Db, holder.IdUsuario, _registry, _cfg);
            if (info is null)
                return await holder.RechazarAsync(nsj.dltz(16640));

            if (!info.EsInterno && !info.EsChofer && !info.EsEmpleado)
            {
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17210), nsj.dltz(17213), ip);
                return await holder.RechazarAsync(nsj.dltz(17214));
            }

            // Sin modulos habilitados el login se rechaza aqui, donde aun se puede auditar el evento.
            if (!info.EsAdmin && !info.Habilitado)
            {
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17210), nsj.dltz(17215), ip);
                return await holder.RechazarAsync(nsj.dltz(17216));
            }

            // Employees may have no companies; every other profile needs at least one.
            if (info.Empresas.Count == 0 && !info.EsEmpleado)
            {
                await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17210), nsj.dltz(17217), ip);
                return await holder.RechazarAsync(nsj.dltz(16662));
            }

            // One fixed user name, compared case-insensitively, skips the licence check.
            if (!string.Equals(usuarioIn, nsj.dltz(5702), System.StringComparison.OrdinalIgnoreCase) && !_license.GetCachedLicense().IsValid)
                return await holder.RechazarAsync(nsj.dltz(17218));
            // The setting must parse as true to apply; a missing or unparseable value leaves
            // admins without TOTP allowed in.
            if (bool.TryParse(_cfg[nsj.dltz(16629)], out var m2fa) && m2fa && info.EsAdmin && !ma.Totp)
                return await holder.RechazarAsync(nsj.dltz(17219));
            if (ma.Totp)
            {
                // An empty code is not counted as a failure. The reply sets the 2FA flag so the
                // app can ask for it.
                var codigo = (req?.Codigo2fa ?? "").Trim();
                if (codigo.Length == 0)
                {
                    await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17220), nsj.dltz(17221), ip);
                    return await holder.RechazarAsync(nsj.dltz(17222), true);
                }
                // The code's format is checked before calling the TOTP service. A wrong code is
                // counted as a failed attempt, unlike the other post-password refusals.
                if (!MovilAuth.EsCodigoTotpValido(codigo) || !await _totp.ValidarCodigoAsync(usuarioIn, codigo))
                {
                    await BitacoraFalloAsync(holder.Db, holder.IdUsuario, usuarioIn, ip, nsj.dltz(17223));
                    return ResultadoLoginMovil.Error(nsj.dltz(17224), true);
                }
            }

            // The login counter grows only once every check has passed.
            await MovilAuth.IncrementarNumeroLoginAsync(holder.Db, holder.IdUsuario);

            if (string.IsNullOrEmpty(info.SecStamp))
            {
                // A missing security stamp is created and existing sessions closed before the
                // device is stored, so the device row carries the new stamp.
                info.SecStamp = await LoginLockout.NuevoSecStampAsync(holder.Db, holder.IdUsuario);
                LoginLockout.CerrarSesion(holder.IdUsuario);
            }

            var uid = MovilAuth.Recortar(req?.DispositivoUid, (int)nsh.dltr(1369));
            // Only the hash of the token is stored; the plaintext leaves once in the response.
            var token = MovilAuth.NuevoRefreshToken(); // refresh token en claro (se rota en cada /refresh)
            // Model, version and device id are cut to fixed lengths before storing.
            var devId = await MovilAuth.GuardarDispositivoAsync(holder.Db, holder.IdUsuario, usuarioIn, MovilAuth.HashToken(token), info.SecStamp, MovilAuth.Recortar(req?.Modelo, (int)nsh.dltr(5038)), MovilAuth.Recortar(req?.AppVersion, 30), uid, ip);
            // The session is marked only after the device is saved.
            LoginLockout.MarcarSesion(holder.IdUsuario);
            await MovilAuth.AuditoriaAsync(holder.Db, usuarioIn, nsj.dltz(17225), MovilAuth.DetalleDispositivo(devId, req?.Modelo, req?.AppVersion), ip);

            return ResultadoLoginMovil.Exito(token, info);
        }
        finally
        {
            // Runs on every return and on exceptions, so no path leaks the connection.
            holder.Db.Dispose();
        }
    }

    private static async Task BitacoraFalloAsync(SqlConnection db, int idUsuario, string usuario, string ip, string motivo)
    {
        // Increments the counter, closes any open session for the user, then audits the reason
        // together with the resulting attempt count and block state.
        var (intentos, bloqueado) = await LoginLockout.IncrementarFalloAsync(db, idUsuario);
        LoginLockout.CerrarSesion(idUsuario);
        await MovilAuth.AuditoriaAsync(db, usuario, nsj.dltz(17207), LoginLockout.DetalleFallo(motivo, intentos, bloqueado), ip);
    }

    /// <summary>Estado compartido de LoginAsync: conexion, cuenta efectiva y cuenta alterna
    ///   cuya contraseña no coincidio.</summary>
    private sealed class LoginMovilState
    {
        public LoginMovilState(SqlConnection db) => Db = db;

        /// <summary>Conexion viva durante todo el login; LoginAsync la libera en su `finally`.</summary>
        public SqlConnection Db { get; }

        /// <summary>Id de la cuenta efectiva del login.</summary>
        public int IdUsuario { get; set; }

        /// <summary>Id de la cuenta alterna cuya contraseña no coincidio (0 si no aplica).</summary>
        public int IdAltNoCoincide { get; set; }

        /// <summary>Cuenta el fallo tambien sobre la cuenta alterna cuando su contraseña no coincidio.</summary>
        public async Task RegistrarFalloAlternoAsync()
        {
            // A locked-out alternate is skipped, so its counter stops growing while it is locked.
            if (IdAltNoCoincide > 0 && await LoginLockout.PuedeIntentarAsync(Db, IdAltNoCoincide))
                await LoginLockout.IncrementarFalloAsync(Db, IdAltNoCoincide);
        }

        /// <summary>Rechaza un login cuya contraseña ya fue validada: limpia los intentos de la
        ///   cuenta y responde el resultado estandar.</summary>
        public async Task<ResultadoLoginMovil> RechazarAsync(string msg, bool requiere2fa = false)
        {
            await LoginLockout.LimpiarIntentosAsync(Db, IdUsuario);
            return ResultadoLoginMovil.Error(msg, requiere2fa);
        }
    }
}
