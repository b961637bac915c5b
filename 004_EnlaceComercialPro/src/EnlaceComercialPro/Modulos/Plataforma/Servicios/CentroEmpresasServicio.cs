/*
 * Answers the control-center screen's requests and wraps each result in a RespuestaCentro with an
 * HTTP-like status: 200 with data, 400 with a message for rejected input, and 500 with a fixed
 * message when an exception escapes. EstadoAsync opens one connection from the "Nomina" connection
 * string and reuses it to build the commercial, payroll and accounting lists, taking every size
 * from one name-to-MB map. Per-database lookups mostly swallow their failures, so a broken
 * database shows nulls instead of failing the whole screen. The action methods first find the
 * database in a catalog (refreshed before changes), check licence limits before activating, record
 * the new state through CentroEmpresas, and log the user. LiberarAsync and
 * TerminarMantenimientoAsync share maintenance state through NominaMantenimiento.
 */
using System.Data.Common;
using System.Net.Sockets;
using System.Reflection;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Maestra;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;
/// <summary>Operaciones del Centro: empresas registradas, activar/desactivar, liberar, desconectar.</summary>
public sealed class CentroEmpresasServicio
{
    // Herramientas
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    /// <summary>
    /// Shared registry of per-system state, last errors, usage counts and the separate portal base
    /// for each payroll database; every state change goes through Cambiar here.
    /// </summary>
    private readonly EnlaceComercialPro.Services.Maestra.CentroEmpresas _centro;
    /// <summary>
    /// A commercial database counts as active exactly when it has an endpoint in this pool.
    /// </summary>
    private readonly EnlaceComercialPro.Services.BridgePoolRegistry _bridgePool;
    private readonly EnlaceComercialPro.Services.IEmpresaDiscoveryService _discovery;
    /// <summary>
    /// Payroll catalog; most payroll actions start by finding the database here and then use the
    /// catalog's spelling of its name.
    /// </summary>
    private readonly INominaEmpresaCatalog _nominaCatalog;
    private readonly Microsoft.Extensions.Logging.ILogger<CentroEmpresasServicio> _log;
    private readonly EnlaceComercialPro.Services.ILicenseService _licencias;
    private readonly NominaConnection _nominaConn;
    private readonly EnlaceComercialPro.Modulos.Plataforma.Datos.NominaSchemaProvisioner _nominaProv;
    private readonly NominaBasePortal _basePortal;

    /// <summary>
    /// The left and right tuples pair up by position, so a new dependency must go in the same slot
    /// on both sides.
    /// </summary>
    public CentroEmpresasServicio(
        Microsoft.Extensions.Configuration.IConfiguration cfg,
        EnlaceComercialPro.Services.Maestra.CentroEmpresas centro,
        EnlaceComercialPro.Services.BridgePoolRegistry pool,
        EnlaceComercialPro.Services.IEmpresaDiscoveryService disc,
        INominaEmpresaCatalog nomCat,
        NominaConnection nomConn,
        EnlaceComercialPro.Modulos.Plataforma.Datos.NominaSchemaProvisioner nomProv,
        Microsoft.Extensions.Logging.ILogger<CentroEmpresasServicio> log,
        EnlaceComercialPro.Services.ILicenseService lic,
        NominaBasePortal basePortal)
        => (_config, _centro, _bridgePool, _discovery, _nominaCatalog, _nominaConn, _nominaProv, _log, _licencias, _basePortal) = (cfg, centro, pool, disc, nomCat, nomConn, nomProv, log, lic, basePortal);

    private static RespuestaCentro Resp(object? o) => new(200, o);
    private static RespuestaCentro Mal(string mensaje) => new(400, new { mensaje });
    /// <summary>
    /// The message is fixed so exception details reach only the log, never the response.
    /// </summary>
    private static RespuestaCentro Falla() => new(500, new { mensaje = "No se pudo procesar la solicitud." });

    /// <summary>Abre la conexión a la base maestra.</summary>
    private async Task<SqlConnection> AbrirNominaAsync()
    {
        // A missing connection string throws instead of returning null; every caller runs this
        // inside a try that turns it into the 500 response.
        var cs = _config.GetConnectionString("Nomina")
            ?? throw new InvalidOperationException("Falta la conexión 'Nomina' en appsettings.local.json");
        // The caller owns the opened connection and disposes it with using.
        var c = new SqlConnection(cs);
        await c.OpenAsync();
        return c;
    }

    /// <summary>Nombres de los .sql embebidos de la carpeta Portal/, sin los 999 ni las plantillas.</summary>
    private static List<string> RecursosPortal()
        => Assembly.GetExecutingAssembly().GetManifestResourceNames()
            .Where(r => r.StartsWith("EnlaceComercialPro.Modulos.Plataforma.Scripts.Portal.", StringComparison.Ordinal)
                     && r.EndsWith(".sql", StringComparison.OrdinalIgnoreCase)
                     && !r.StartsWith("EnlaceComercialPro.Modulos.Plataforma.Scripts.Portal.999", StringComparison.Ordinal)
                     && !r.Contains(".Plantillas.", StringComparison.OrdinalIgnoreCase))
            .ToList();

    /// <summary>true si el puerto acepta conexión TCP (0,4 s).</summary>
    private static async Task<bool> PuertoAbiertoAsync(int port)
    {
        // The construction of the client is inside the try, so any exception there also yields
        // false.
        try
        {
            using var t = new TcpClient();
            var conectar = t.ConnectAsync("localhost", port);
            // The connect attempt races a 400 ms delay: if the delay wins the result is false and
            // the client is disposed. If the attempt fails first, Connected is false, and the
            // attempt is never awaited, so its exception is not rethrown.
            return await Task.WhenAny(conectar, Task.Delay(400)) == conectar && t.Connected;
        }
        catch { return false; }
    }

    /// <summary>
    /// The match ignores case, so "empresa1" finds the catalog entry "EMPRESA1", and callers then
    /// work with e.Db rather than the caller's text.
    /// </summary>
    private async Task<NominaEmpresa?> EmpresaAsync(string db, bool refrescar)
    {
        var lista = await _nominaCatalog.ListAsync(refrescar);
        return lista.FirstOrDefault(x => string.Equals(x.Db, db, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>Sesiones SQL abiertas sobre la base; null si no hay permiso para verlas o si falla la consulta.</summary>
    private async Task<List<SesionSql>?> SesionesAsync(SqlConnection c, string db)
    {
        try
        {
            // Null means the sessions could not be seen, as opposed to an empty list meaning none
            // are open; responses report that difference as sinPermiso.
            if (!await CentroSql.PuedeVerSesionesAsync(c)) return null;
            return await CentroSql.SesionesAsync(c, db);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "No se pudieron leer las sesiones de {Db}", db);
            return null;
        }
    }

    /// <summary>
    /// Null passes through as null, keeping the no-permission case visible to the screen.
    /// </summary>
    private static IEnumerable<object>? VistaSesiones(List<SesionSql>? s)
        => s?.Select(x => CentroSql.Vista(x, "EnlaceComercialPro"));

    /// <summary>
    /// Only the first 200 differences go into the response, while callers report the full count:
    /// 350 differences give total 350 but a liga list of 200.
    /// </summary>
    private static object? Diferencias(List<NominaLigaRevision.Diferencia>? l)
        => l?.Take(200).Select(x => new { codigo = x.Codigo, expediente = x.Expediente, enBritevex = x.EnBritevex, campos = x.Campos });

    public async Task<RespuestaCentro> EstadoAsync()
    {
        try
        {
            // All three lists reuse this one connection, so they are built one after another, not
            // in parallel.
            using var c = await AbrirNominaAsync();
            var edicion = await CentroSql.EdicionAsync(c);
            var bases = await CentroSql.TamanosAsync(c);
            // Gives null for a database missing from the size map; the builders also use that map
            // to skip payroll and accounting databases not present on the server.
            decimal? Mb(string db) => bases.TryGetValue(db, out var mb) ? mb : null;
            // The pool is read once so the commercial and accounting lists see the same snapshot.
            var pool = _bridgePool.GetAll().ToList();
            var comerciales = await ComercialesAsync(c, pool, Mb);
            var nominas = await NominasAsync(c, bases, Mb);
            var contabilidad = await ContabilidadesAsync(c, bases, pool, Mb);
            var maestra = CentroSql.BaseMaestra(_config);
            int? usuarios = null, prospectos = null;
            // These counts are optional; a failing query leaves them null instead of failing the
            // screen.
            try { usuarios = await CentroSql.UsuariosAsync(c); } catch { }
            try { prospectos = await CentroSql.ProspectosAsync(c); } catch { }
            // With no cached licence every system shows as contracted (contratado true) with a
            // null limit, and excedido becomes an empty list.
            var lic = _licencias.GetCachedLicense();
            var uso = _centro.UsoPorSistema();
            // activas comes from the registry's usage per system and is 0 when the system has no
            // entry.
            object Sistema(string s) => new
            {
                contratado = lic?.SistemaActivo(s) ?? true,
                permitidas = lic?.EmpresasPermitidas(s),
                activas = uso.TryGetValue(s, out var n) ? n : 0
            };
            var licencia = new
            {
                comercial = Sistema("comercial"),
                nomina = Sistema("nomina"),
                contabilidad = Sistema("contabilidad"),
                crm = lic?.SistemaActivo("crm") ?? true,
                excedido = lic?.Excedido ?? new List<LicenseExcedido>()
            };
            return Resp(new
            {
                edicion,
                limiteMb = CentroSql.LimiteMb(edicion),
                maestra = new { nombre = maestra, mb = Mb(maestra), usuarios, prospectos },
                comerciales,
                nominas,
                contabilidad,
                licencia
            });
        }
        catch (Exception ex) { _log.LogError(ex, "Centro.Estado"); return Falla(); }
    }

    /// <summary>
    /// Lists every database known to either the discovery catalog or the bridge pool, so if
    /// discovery fails, pool entries still appear.
    /// </summary>
    private async Task<List<object>> ComercialesAsync(SqlConnection c, List<BridgePoolRegistry.BridgeEndpoint> pool, Func<string, decimal?> Mb)
    {
        var recursos = RecursosPortal();
        List<EmpresaInfo> empresas;
        try { empresas = await _discovery.ListarEmpresasAsync(true, default); }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "El catálogo de empresas comerciales no responde");
            empresas = new List<EmpresaInfo>();
        }
        var lista = new List<object>();
        // Blank names are dropped and each name appears once regardless of case, then the names
        // are sorted.
        var dbs = empresas.Select(d => d.DbName)
            .Concat(pool.Select(p => p.DbName ?? ""))
            .Where(x => !string.IsNullOrWhiteSpace(x))
            .Distinct(StringComparer.OrdinalIgnoreCase);
        foreach (var db in dbs.OrderBy(x => x))
        {
            // Pending scripts and the port probe are computed only for databases in the pool and
            // stay null otherwise; a failure in ScriptsAplicadosAsync is not caught here and ends
            // EstadoAsync with the 500 response.
            var puente = pool.FirstOrDefault(p => string.Equals(p.DbName, db, StringComparison.OrdinalIgnoreCase));
            var empresa = empresas.FirstOrDefault(x => string.Equals(x.DbName, db, StringComparison.OrdinalIgnoreCase));
            int? pendientes = null;
            bool? enlace = null;
            if (puente != null)
            {
                pendientes = CentroSql.Pendientes(recursos, await CentroSql.ScriptsAplicadosAsync(c, db, "EsquemaPortal"));
                enlace = await PuertoAbiertoAsync(puente.Port);
            }
            // The RFC comes from the pool when non-empty, else from the catalog, else an empty
            // string; the name falls back from pool to catalog to the database name.
            var rfcPuente = puente?.Rfc;
            lista.Add(new
            {
                db,
                empresaId = puente?.EmpresaId,
                nombre = puente?.DisplayName ?? empresa?.DisplayName ?? db,
                rfc = (rfcPuente is { Length: > 0 } ? rfcPuente : empresa?.Rfc) ?? "",
                activa = puente != null,
                puerto = puente?.Port,
                enlace,
                pendientes,
                mb = Mb(db),
                error = puente != null ? _centro.UltimoError("comercial", db) : null
            });
        }
        return lista;
    }

    /// <summary>
    /// Only catalog companies whose database appears in the size map are listed, so catalog entries
    /// without a database on the server are left out.
    /// </summary>
    private async Task<List<object>> NominasAsync(SqlConnection c, Dictionary<string, decimal> bases, Func<string, decimal?> Mb)
    {
        var recursos = CentroSql.RecursosNomina();
        IReadOnlyList<NominaEmpresa> empresas;
        try { empresas = await _nominaCatalog.ListAsync(true); }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "El catálogo de empresas no responde");
            empresas = new List<NominaEmpresa>();
        }
        var hayRegistro = _centro.TieneRegistro("nomina");
        var lista = new List<object>();
        foreach (var e in empresas.Where(x => bases.ContainsKey(x.Db)))
        {
            // While a database is in maintenance no query touches it: the entry carries null
            // counts, the stored state (or "desconocido") and who holds the maintenance and until
            // when.
            var mant = NominaMantenimiento.Consultar(e.Db);
            if (mant is not null)
            {
                lista.Add(new
                {
                    db = e.Db,
                    nombre = e.Nombre,
                    rfc = e.Rfc,
                    estado = _centro.Estado("nomina", e.Db) ?? "desconocido",
                    empleados = (int?)null,
                    expedientes = (int?)null,
                    pendientes = (int?)null,
                    mb = Mb(e.Db),
                    error = (string?)null,
                    mantenimiento = new { hasta = mant.Hasta.ToString("yyyy-MM-dd HH:mm"), usuario = mant.Usuario }
                });
                continue;
            }
            // destino is the separate portal base when one is registered and present on the
            // server, else the payroll database itself; if the registered "X" is missing from the
            // size map, faltaBase is true and destino falls back to e.Db.
            var basePortal = _centro.BasePortal(e.Db);
            var faltaBase = basePortal != null && !bases.ContainsKey(basePortal);
            var destino = basePortal != null && !faltaBase ? basePortal : e.Db;
            int? empleados = null, expedientes = null, tablasViejas = null;
            try { empleados = await CentroSql.EmpleadosAsync(c, e.Db); } catch { }
            var datosEnCpq = false;
            // datosEnCpq checks for portal tables in the payroll database itself, independent of
            // destino.
            try { datosEnCpq = await CentroSql.TieneTablasPortalAsync(c, e.Db); } catch { }
            try
            {
                if (await CentroSql.TieneTablasPortalAsync(c, destino))
                    expedientes = await CentroSql.ExpedientesAsync(c, destino);
            }
            catch { }
            // Leftover tables are looked for only when a separate portal base exists and is
            // present.
            if (basePortal != null && !faltaBase)
            {
                try { tablasViejas = await CentroSql.TablasViejasAsync(c, e.Db, basePortal); } catch { }
            }
            // This query is not inside a try, so its failure ends EstadoAsync with the 500
            // response.
            var aplicados = await CentroSql.ScriptsAplicadosAsync(c, destino, "EsquemaNomina");
            // The shown state is derived from the stored state, whether the payroll system has any
            // registration, and how many schema scripts destino has applied; pendientes is
            // computed only when that count is non-zero.
            var estado = CentroSql.EstadoNomina(_centro.Estado("nomina", e.Db), hayRegistro, aplicados.Count);
            lista.Add(new
            {
                db = e.Db,
                nombre = e.Nombre,
                rfc = e.Rfc,
                estado,
                empleados,
                expedientes,
                pendientes = aplicados.Count != 0 ? CentroSql.Pendientes(recursos, aplicados) : (int?)null,
                mb = Mb(e.Db),
                error = _centro.UltimoError("nomina", e.Db),
                mantenimiento = (object?)null,
                basePortal,
                mbPortal = basePortal == null ? null : Mb(basePortal),
                faltaBase,
                tablasViejas,
                datosEnCpq,
                desde = basePortal == null ? null : _centro.BasePortalDesde(e.Db)?.ToString("yyyy-MM-dd")
            });
        }
        return lista;
    }

    /// <summary>
    /// A null result from the accounting query is treated as an empty list.
    /// </summary>
    private async Task<List<object>> ContabilidadesAsync(SqlConnection c, Dictionary<string, decimal> bases, List<BridgePoolRegistry.BridgeEndpoint> pool, Func<string, decimal?> Mb)
    {
        var lista = new List<object>();
        var contabilidades = await CentroSql.ContabilidadesAsync(c) ?? new List<(string, string)>();
        foreach (var (nombre, db) in contabilidades)
        {
            // Entries with no database name or whose database is not in the size map are skipped.
            if (db == null || !bases.ContainsKey(db)) continue;
            string? rfc = null;
            try { rfc = await CentroSql.RfcAsync(c, db); } catch { }
            // The link to a commercial company is by RFC: the pool RFC is trimmed and compared
            // ignoring case, while the database RFC is used as read; an empty or missing RFC links
            // to nothing.
            var liga = string.IsNullOrEmpty(rfc) ? null
                : pool.FirstOrDefault(p => string.Equals((p.Rfc ?? "").Trim(), rfc, StringComparison.OrdinalIgnoreCase));
            lista.Add(new
            {
                db,
                nombre,
                rfc = rfc ?? "",
                estado = _centro.Estado("contabilidad", db) ?? "desconocido",
                ligaComercial = liga?.DisplayName,
                mb = Mb(db)
            });
        }
        return lista;
    }

    /// <summary>
    /// accion is compared against "desactivar", "activar" and "actualizar"; only "actualizar"
    /// requires the base to be active already.
    /// </summary>
    public async Task<RespuestaCentro> NominaAsync(string accion, string db, string usuario)
    {
        // The catalog is refreshed so a newly added company can be acted on at once.
        var e = await EmpresaAsync(db, refrescar: true);
        if (e is null) return Mal("Base no encontrada en el catálogo del portal.");
        var estado = _centro.Estado("nomina", e.Db);
        if (accion == "actualizar" && estado != "activo")
            return Mal("Solo se puede actualizar una base activa.");
        try
        {
            if (accion == "desactivar")
            {
                // Deactivation only records the state; the database itself is not touched.
                _centro.Cambiar("nomina", e.Db, e.Nombre, e.Rfc, "inactivo", usuario, null);
                _log.LogInformation("Centro.Nomina: {Usuario} desactivó {Db}", usuario, e.Db);
                return Resp(new { ok = true, mensaje = $"{e.Nombre} quedó desactivada." });
            }
            // The licence limit is checked only when the base is not already active, so activating
            // an active base again is not blocked by it.
            if (accion == "activar" && estado != "activo")
                if (_centro.NoPermiteActivar("nomina", _licencias.GetCachedLicense(), "activar la nómina") is { } stop)
                    return Mal(stop);
            // When no separate portal base is registered and a Britevex connection string exists,
            // the company is first recorded with its current state (inactivo when none) and then
            // CrearVaciaAsync runs for it.
            if (accion == "activar" && _centro.BasePortal(e.Db) == null && !string.IsNullOrEmpty(_nominaConn.Britevex(e.Db, false)))
            {
                _centro.Cambiar("nomina", e.Db, e.Nombre, e.Rfc, estado ?? "inactivo", usuario, null);
                await _basePortal.CrearVaciaAsync(e.Db, usuario);
            }
            // The base is ensured and the schema provisioned over a connection that is closed
            // before the state is saved.
            var cs = _nominaConn.For(e.Db);
            CentroSql.AsegurarBase(e.Db, cs, _log);
            using (var c = new SqlConnection(cs))
            {
                await c.OpenAsync();
                await _nominaProv.EnsureAsync(c);
            }
            // activar saves activo; actualizar keeps the stored state, which the guard above has
            // already required to be activo.
            _centro.Cambiar("nomina", e.Db, e.Nombre, e.Rfc, accion == "activar" ? "activo" : estado ?? "activo", usuario, null);
            _log.LogInformation("Centro.Nomina: {Usuario} {Accion} {Db}", usuario, accion == "activar" ? "activó" : "actualizó", e.Db);
            return Resp(new { ok = true, mensaje = $"{accion}: {e.Nombre} lista." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Centro.Nomina {Accion} {Db}", accion, e.Db);
            // On failure the previous state (or inactivo) is written back with the exception
            // message as the error; the inner try keeps a failure there from replacing the 500
            // response.
            try { _centro.Cambiar("nomina", e.Db, e.Nombre, e.Rfc, estado ?? "inactivo", usuario, ex.Message); } catch { }
            return new RespuestaCentro(500, new { mensaje = $"No se pudo {accion} la base." });
        }
    }

    public async Task<RespuestaCentro> ConexionesAsync(string db)
    {
        // Read-only, so the catalog is not refreshed.
        var e = await EmpresaAsync(db, refrescar: false);
        if (e is null) return Mal("Base no encontrada en el catálogo del portal.");
        try
        {
            using var c = await AbrirNominaAsync();
            var sesiones = await SesionesAsync(c, e.Db);
            var mant = NominaMantenimiento.Consultar(e.Db);
            return Resp(new
            {
                db = e.Db,
                nombre = e.Nombre,
                conexiones = VistaSesiones(sesiones),
                sinPermiso = sesiones == null,
                mantenimiento = mant == null ? null : new { hasta = mant.Hasta.ToString("yyyy-MM-dd HH:mm"), usuario = mant.Usuario }
            });
        }
        catch (Exception ex) { _log.LogError(ex, "Centro.Conexiones {Db}", e.Db); return Falla(); }
    }

    /// <summary>Pone la base en mantenimiento por unos minutos y cierra las sesiones SQL que la ocupan.</summary>
    public async Task<RespuestaCentro> LiberarAsync(string db, int minutos, string usuario)
    {
        var e = await EmpresaAsync(db, refrescar: true);
        if (e is null) return Mal("Base no encontrada en el catálogo del portal.");
        try
        {
            // Maintenance starts before any session is closed; minutos goes straight into
            // TimeSpan.FromMinutes.
            var mant = NominaMantenimiento.Iniciar(e.Db, minutos, usuario);
            _log.LogInformation("Centro.Liberar: {Usuario} — {Db} hasta {Hasta}", usuario, e.Db, mant.Hasta);
            // Sessions are read only after this 2 s pause, so any that end within it are neither
            // listed nor closed.
            await Task.Delay(2000);
            using var c = await AbrirNominaAsync();
            var cerradas = 0;
            // Without permission to see sessions nothing is closed, cerradas stays 0, and the
            // later re-read also gives null, so sinPermiso is true.
            var abiertas = await SesionesAsync(c, e.Db) ?? new List<SesionSql>();
            foreach (var s in abiertas.Where(x => CentroSql.EsCerrable(x, "EnlaceComercialPro")))
            {
                // One session that fails to close is logged and the rest are still tried; cerradas
                // counts only successes.
                try
                {
                    await CentroSql.CerrarSesionAsync(c, s.Id);
                    cerradas++;
                }
                catch (Exception ex) { _log.LogWarning(ex, "No se pudo cerrar la sesión {Id} de {Db}", s.Id, e.Db); }
            }
            // Sessions are read again to report what is still open; with 2 left the message ends "
            // Siguen abiertas 2 sesión(es)."
            var quedan = await SesionesAsync(c, e.Db);
            return Resp(new
            {
                ok = true,
                hasta = mant.Hasta.ToString("yyyy-MM-dd HH:mm"),
                cerradas,
                conexiones = VistaSesiones(quedan),
                sinPermiso = quedan == null,
                mensaje = $"{e.Nombre} queda en mantenimiento hasta {mant.Hasta:HH:mm}." + (quedan?.Count > 0 ? $" Siguen abiertas {quedan.Count} sesión(es)." : "")
            });
        }
        catch (Exception ex) { _log.LogError(ex, "Centro.Liberar {Db}", e.Db); return Falla(); }
    }

    public async Task<RespuestaCentro> TerminarMantenimientoAsync(string db, string usuario)
    {
        // The catalog is not consulted; the name is only checked with NombreValido, so a database
        // no longer in the catalog can still leave maintenance.
        if (string.IsNullOrWhiteSpace(db) || !CentroSql.NombreValido(db)) return Mal("Base inválida.");
        // Maintenance ends first, so later failures only add notices and the response is always
        // 200 with ok true.
        NominaMantenimiento.Terminar(db);
        _log.LogInformation("Centro.TerminarMantenimiento: {Usuario} — {Db}", usuario, db);
        var aviso = "";
        var basePortal = _centro.BasePortal(db);
        if (basePortal != null)
        {
            try
            {
                // The portal base is released on its own server, then NominaConnection.Olvidar
                // runs for the payroll database; a failure in either becomes a notice, not an
                // error.
                NominaBasePortal.Soltar(_nominaConn.Servidor(basePortal), db, _log);
                NominaConnection.Olvidar(db);
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "No se pudo soltar la base del portal de {Db}", db);
                aviso = " No se pudo soltar la base del portal.";
            }
            try
            {
                var viejas = await _basePortal.TablasViejasAsync(db);
                if (viejas.Count > 0) aviso += $" Quedan {viejas.Count} tabla(s) vieja(s) por apartar.";
            }
            catch { }
        }
        // Each notice starts with a space and is appended in order; a liga review failure is only
        // logged and leaves liga null.
        List<NominaLigaRevision.Diferencia>? diferencias = null;
        try
        {
            diferencias = await NominaLigaRevision.RevisarAsync(_nominaConn.For(db));
            if (diferencias.Count > 0) aviso += $" La liga tiene {diferencias.Count} diferencia(s).";
        }
        catch (Exception ex) { _log.LogWarning(ex, "No se pudo revisar la liga de {Db}", db); }
        aviso += " Los usuarios ya pueden entrar.";
        return Resp(new { ok = true, mensaje = "Mantenimiento terminado." + aviso, liga = Diferencias(diferencias) });
    }

    /// <summary>Mueve, regresa o aparta las tablas viejas de la base propia del portal.</summary>
    public async Task<RespuestaCentro> BasePropiaAsync(string accion, string db, string usuario)
    {
        var e = await EmpresaAsync(db, refrescar: true);
        if (e is null) return Mal("Base no encontrada en el catálogo del portal.");
        try
        {
            NominaBasePortal.Resultado r;
            // "mover" and "regresar" choose their operations; any other accion sets the old tables
            // aside.
            if (accion == "mover") r = await _basePortal.MoverAsync(e.Db, usuario);
            else if (accion == "regresar") r = await _basePortal.RegresarAsync(e.Db, usuario);
            else r = await _basePortal.ApartarViejasAsync(e.Db, usuario);
            // A result that is not Ok becomes a 400 that still carries the steps taken, without
            // tables or backup.
            return r.Ok
                ? Resp(new { ok = true, mensaje = r.Mensaje, pasos = r.Pasos, tablas = r.Tablas, respaldo = r.Respaldo })
                : new RespuestaCentro(400, new { ok = false, mensaje = r.Mensaje, pasos = r.Pasos });
        }
        catch (Exception ex) { _log.LogError(ex, "BasePropia.{Accion} {Db}", accion, e.Db); return Falla(); }
    }

    /// <summary>Revisión de la liga contra Britevex, sin tocar nada.</summary>
    public async Task<RespuestaCentro> RevisarLigaAsync(string db)
    {
        var e = await EmpresaAsync(db, refrescar: false);
        if (e is null) return Mal("Base no encontrada en el catálogo del portal.");
        try
        {
            var rev = await NominaLigaRevision.RevisarAsync(_nominaConn.For(e.Db));
            return Resp(new { db = e.Db, nombre = e.Nombre, total = rev.Count, liga = Diferencias(rev) });
        }
        catch (NominaEnMantenimientoException) { return Mal("La base está en mantenimiento por otra operación. Espera unos minutos y reintenta."); }
        catch (Exception ex) { _log.LogError(ex, "RevisarLiga {Db}", e.Db); return Falla(); }
    }

    public async Task<RespuestaCentro> RevisarBasePropiaAsync(string db)
    {
        var e = await EmpresaAsync(db, refrescar: false);
        if (e is null) return Mal("Base no encontrada en el catálogo del portal.");
        try
        {
            var r = await _basePortal.RevisarAsync(e.Db);
            var viejas = await _basePortal.TablasViejasAsync(e.Db);
            // Only counts of tables and old tables are returned, not their names.
            return Resp(new
            {
                db = e.Db,
                nombre = e.Nombre,
                destino = r.Destino,
                basePortal = r.BasePortal,
                puede = r.Puede,
                problemas = r.Problemas,
                tablas = r.Tablas.Count,
                renglones = r.Renglones,
                viejas = viejas.Count
            });
        }
        catch (Exception ex) { _log.LogError(ex, "RevisarBasePropia {Db}", e.Db); return Falla(); }
    }

    /// <summary>
    /// The company is looked up in the discovery catalog, not the payroll catalog, and that catalog
    /// is refreshed first.
    /// </summary>
    public async Task<RespuestaCentro> ComercialActivarAsync(string db, ActivadorComercial activador, string usuario)
    {
        if (string.IsNullOrWhiteSpace(db)) return Mal("Falta la base.");
        try
        {
            var empresas = await _discovery.ListarEmpresasAsync(true, default);
            var e = empresas.FirstOrDefault(x => string.Equals(x.DbName, db, StringComparison.OrdinalIgnoreCase));
            if (e is null || string.IsNullOrWhiteSpace(e.DataSource)) return Mal("La empresa no tiene servidor registrado.");
            // The licence limit is checked only when the database has no bridge endpoint yet, so
            // reactivating an active company is not blocked by it.
            if (!_bridgePool.GetAll().Any(p => string.Equals(p.DbName, e.DbName, StringComparison.OrdinalIgnoreCase)))
                if (_centro.NoPermiteActivar("comercial", _licencias.GetCachedLicense(), "activar la empresa comercial") is { } stop)
                    return Mal(stop);
            var plantilla = _config.GetConnectionString("Britevex");
            if (string.IsNullOrWhiteSpace(plantilla)) return Mal("Falta la conexión de Britevex en la configuración.");
            // The Britevex template keeps all its settings except the server and catalog, which
            // become the company's: a template with server "S1" and a company on "S2" with
            // database "B" yields Data Source "S2" and Initial Catalog "B".
            var cs = new SqlConnectionStringBuilder(plantilla) { DataSource = e.DataSource, InitialCatalog = e.DbName }.ConnectionString;
            var r = await activador.ActivarAsync(new ActivadorComercial.Solicitud(e.DbName, e.DataSource, e.Rfc, e.DisplayName, null, cs, "centro", usuario));
            if (!r.Ok) return new RespuestaCentro(400, new { mensaje = r.Error });
            var nombre = string.IsNullOrWhiteSpace(e.DisplayName) ? e.DbName : e.DisplayName;
            // The notice joins a stopped service and any table error; a non-empty notice still
            // returns ok true, with aviso true so the screen can flag it.
            var aviso = ((r.ServicioCorriendo ? "" : $"El servicio {r.ServiceName} no está corriendo. ") + (r.ErrorTablas ?? "")).Trim();
            var mensaje = (r.YaEstaba ? $"{nombre} ya estaba activa." : $"{nombre} quedó activa.") + (aviso.Length > 0 ? " " + aviso : "");
            return Resp(new { ok = true, aviso = aviso.Length > 0, mensaje });
        }
        catch (Exception ex) { _log.LogError(ex, "ComercialActivar {Db}", db); return Falla(); }
    }

    /// <summary>
    /// Any accion other than "activar" deactivates.
    /// </summary>
    public async Task<RespuestaCentro> ContabilidadAsync(string accion, string db, string usuario)
    {
        if (string.IsNullOrWhiteSpace(db)) return Mal("Falta la base.");
        try
        {
            using var c = await AbrirNominaAsync();
            // The database name is resolved through the accounting query; a null database means it
            // was not found and gives a 400.
            var (nombre, baseDb) = await CentroSql.ContabilidadAsync(c, db);
            if (baseDb == null) return Mal("Base de contabilidad no encontrada.");
            var activar = accion == "activar";
            // As with payroll, the licence limit is checked only when the base is not already
            // active.
            if (activar && _centro.Estado("contabilidad", baseDb) != "activo")
                if (_centro.NoPermiteActivar("contabilidad", _licencias.GetCachedLicense(), "activar la contabilidad") is { } stop)
                    return Mal(stop);
            // The state is stored under the resolved database name rather than the caller's text,
            // with no RFC.
            _centro.Cambiar("contabilidad", baseDb, nombre, null, activar ? "activo" : "inactivo", usuario, null);
            _log.LogInformation("Centro.Contabilidad: {Usuario} {Accion} {Db}", usuario, activar ? "activó" : "desactivó", baseDb);
            return Resp(new { ok = true, mensaje = activar ? $"{nombre} quedó activa." : $"{nombre} quedó desactivada." });
        }
        catch (Exception ex) { _log.LogError(ex, "Centro.Contabilidad {Accion}", accion); return Falla(); }
    }
}
