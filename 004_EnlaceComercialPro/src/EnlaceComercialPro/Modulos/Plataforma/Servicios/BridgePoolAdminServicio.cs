/*
 * Handles the admin operations on the Bridge Pool: listing it, listing candidate databases,
 * re-running schema scripts, adding a company and removing one. Each public method returns an
 * anonymous object with an `ok` flag, so callers read failures from the result instead of catching
 * exceptions. Adding checks the license, validates the request and then hands the full setup to
 * `_activador`. Removing takes the entry out of `_poolStore`, unregisters it from `_activador`,
 * deletes the Windows service and can also delete the state directory, in that order. Most
 * responses carry an eight-character correlation id that also appears in the log lines.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    /// <summary>
    /// Orquesta ALTA, BAJA y reprovisionado de esquema de empresas del Bridge Pool reutilizando
    /// la infraestructura ya existente: SqlDiscoveryService, BridgeServiceManager,
    /// BridgePoolStore y ActivadorComercial.
    /// </summary>
    public class BridgePoolAdminServicio
    {
        private readonly ILogger<BridgePoolAdminServicio> _logger;
        private readonly SqlDiscoveryService _sqlDiscovery;
        private readonly BridgeServiceManager _serviceMgr;
        private readonly BridgePoolStore _poolStore;
        private readonly IConfiguration _config;
        private readonly ActivadorComercial _activador;
        /// <summary>
        /// The provider is only used in `AgregarAsync`, to resolve license, registry and
        /// company-center services when the call runs. Any of them can come back null, and that
        /// case is handled there.
        /// </summary>
        private readonly IServiceProvider _sp;

        public BridgePoolAdminServicio(
            ILogger<BridgePoolAdminServicio> logger,
            SqlDiscoveryService sqlDiscovery,
            BridgeServiceManager serviceMgr,
            BridgePoolStore poolStore,
            IConfiguration config,
            ActivadorComercial activador,
            IServiceProvider sp)
        {
            _logger = logger;
            _sqlDiscovery = sqlDiscovery;
            _serviceMgr = serviceMgr;
            _poolStore = poolStore;
            _config = config;
            _activador = activador;
            _sp = sp;
        }

        /// <summary>
        /// The "N" format gives 32 hex digits with no dashes, and the range keeps the first 8 (for
        /// example "3f9a0c1e"). The value is short enough to quote in support while still tying a
        /// response to its log lines.
        /// </summary>
        private static string TraceId()
            => Guid.NewGuid().ToString("N")[..8];

        // ── Estado del pool ──────────────────────────────────────
        public async Task<object> PoolAsync()
        {
            // Returns the pool entries unchanged together with their count. Errors from the store
            // are not caught here.
            var entries = await _poolStore.ListAsync();
            return new
            {
                ok = true,
                pool = entries,
                count = entries.Count
            };
        }

        // ── Empresas disponibles en SQL (step 1 del modal) ───────
        public async Task<object> DisponiblesAsync(IEmpresaDiscoveryService disc)
        {
            try
            {
                // This set is used only to mark which discovered databases are already registered.
                // It ignores case, so "Empresa01" and "EMPRESA01" count as the same database.
                var pool = (await _poolStore.ListAsync())
                    .Select(p => p.DbName)
                    .ToHashSet(StringComparer.OrdinalIgnoreCase);

                var empresas = await disc.ListarEmpresasAsync(true);
                // Entries with a blank DbName are dropped. The rest are sorted by display name,
                // falling back to DbName, in culture-aware order that ignores case. The same
                // fallback fills `nombre`, and a null RFC becomes an empty string.
                var lista = empresas
                    .Where(e => !string.IsNullOrWhiteSpace(e.DbName))
                    .OrderBy(e => !string.IsNullOrWhiteSpace(e.DisplayName) ? e.DisplayName : e.DbName, StringComparer.CurrentCultureIgnoreCase)
                    .Select(e => new {
                        dbName = e.DbName,
                        nombre = !string.IsNullOrWhiteSpace(e.DisplayName) ? e.DisplayName : e.DbName,
                        rfc = e.Rfc ?? "",
                        yaEnPool = pool.Contains(e.DbName)
                    });
                return new { ok = true, empresas = lista };
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[BridgePoolAdmin] Disponibles fallo");
                return new { ok = false, error = "No se pudo consultar el SQL" };
            }
        }

        // True si `dataSource` corresponde a una instancia SQL detectada (por DataSource del
        // pool o por nombre de instancia).
        private async Task<bool> EstaInstanceDetectada(string dataSource)
        {
            // Fuente 1: DataSources configurados en el app y el de la cadena base.
            var defConn = _config["Connections:DefaultConnection:DataSource"] ?? "";
            // The configured DataSource value may hold several instances separated by ';'. Blank
            // pieces are skipped and whitespace is trimmed, so "A; B;" yields "A" and "B".
            var defaultDs = defConn.Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
            var conns = new List<string>(defaultDs);
            // The builder throws on a malformed connection string. That error is swallowed so the
            // other sources are still consulted.
            try { conns.Add(new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(_config["Connections:DefaultConnection:ConnectionString"] ?? "").DataSource); }
            catch { }

            // Fuente 2: pool persistido
            try
            {
                var pool = await _poolStore.ListAsync();
                conns.AddRange(pool.Select(p => p.DataSource));
            }
            catch { }

            // Fuente 3: SQL discovery activo (escaneo TCP/UDP real).
            try
            {
                // This runs a live network scan, so it can be the slow part of an add. A failed
                // scan is ignored and leaves only the configured and pooled sources.
                var dets = await _sqlDiscovery.DetectInstancesAsync(false);
                conns.AddRange(dets.Select(i => i.FullName));
            }
            catch { }

            // The match must be exact apart from case. "SRV\SQL" matches "srv\sql", but it does
            // not match "SRV\SQL,1433" or "srv".
            return conns.Contains(dataSource, StringComparer.OrdinalIgnoreCase);
        }

        // ── REPROVISIONAR esquema de una base ya en el pool ──────
        // Reaplica los scripts del esquema sobre la base registrada, con credenciales SQL
        // explícitas o con la cadena base del app.
        public async Task<object> ReprovisionarAsync(ReprovisionRequest req)
        {
            var trace = TraceId();
            // The name is validated before it is used to look up the pool or build a connection. A
            // null request fails with the same message as a bad name.
            if (req == null || !BridgePoolStore.IsValidDatabaseName(req.DbName))
                return new { ok = false, error = "Nombre de base inválido", correlationId = trace };

            var pool = await _poolStore.ListAsync();
            // Only databases already registered can be reprovisioned. The match ignores case, and
            // the stored DbName and DataSource are used from here on rather than the request
            // values.
            var entry = pool.FirstOrDefault(p => string.Equals(p.DbName, req.DbName, StringComparison.OrdinalIgnoreCase));
            if (entry is null)
                return new { ok = false, error = "'" + req.DbName + "' no está en el pool", correlationId = trace };

            SqlConnectionStringBuilder csb;
            string credDesc;
            // Explicit SQL credentials are used only when both user and password are non-blank. If
            // either is missing, the app's base connection string supplies the credentials
            // instead.
            if (!string.IsNullOrWhiteSpace(req.SqlUser) && !string.IsNullOrWhiteSpace(req.SqlPassword))
            {
                if (!ReglasBridgePoolAdmin.SonCredencialesValidas(req.SqlUser, req.SqlPassword))
                    return new { ok = false, error = "Usuario o contraseña SQL inválidos", correlationId = trace };
                // Server and catalog come from the pool entry, not the request. Encryption is on,
                // the server certificate is not validated, and opening a connection gives up after
                // 10 seconds.
                csb = new SqlConnectionStringBuilder
                {
                    DataSource = entry.DataSource,
                    InitialCatalog = entry.DbName,
                    UserID = req.SqlUser,
                    Password = req.SqlPassword,
                    TrustServerCertificate = true,
                    Encrypt = true,
                    ConnectTimeout = 10
                };
                credDesc = "Usuario SQL: " + req.SqlUser;
            }
            else
            {
                // This reads the standard ConnectionStrings:DefaultConnection entry. That is a
                // different key from the one `EstaInstanceDetectada` reads.
                var baseConnStr = _config.GetConnectionString("DefaultConnection");
                if (string.IsNullOrWhiteSpace(baseConnStr))
                {
                    _logger.LogWarning("[BridgePoolAdmin] [{Trace}] No hay cadena base del app para derivar credenciales.", trace);
                    return new { ok = false, error = "No se puede reprovisionar: sin cadena base del app (DefaultConnection).", correlationId = trace };
                }
                try
                {
                    // The base string keeps its authentication settings, but its server and
                    // catalog are replaced with the pool entry's.
                    csb = new SqlConnectionStringBuilder(baseConnStr)
                    {
                        InitialCatalog = entry.DbName,
                        DataSource = entry.DataSource
                    };
                }
                catch (Exception exCsb)
                {
                    _logger.LogError(exCsb, "[BridgePoolAdmin] [{Trace}] Cadena base del app inválida", trace);
                    return new { ok = false, error = "La cadena base del app no es válida", correlationId = trace };
                }
                credDesc = "Default rapido (Integrated Security / AD)";
            }

            // Verificación PREVIA (preflight) de la conexión SQL con esas credenciales.
            try
            {
                // The check connects to master with the same credentials, so it reaches the server
                // even before the target catalog is usable. The database name is passed separately
                // to the wait helper.
                var csvCheck = new SqlConnectionStringBuilder(csb.ConnectionString) { InitialCatalog = "master" }.ConnectionString;
                if (!await BridgePoolStore.EsperarSqlConexionAsync(csvCheck, entry.DbName))
                    return new { ok = false, error = "No se puede conectar a la base '" + entry.DbName + "' con esas credenciales.", correlationId = trace };
            }
            catch (Exception exCred)
            {
                _logger.LogError(exCred, "[BridgePoolAdmin] [{Trace}] Preflight de credenciales fallo", trace);
                return new { ok = false, error = "Error verificando las credenciales SQL", correlationId = trace };
            }

            // The install call is synchronous and reports its outcome through a result object,
            // which carries either ScriptsApplied or an Exception with an ErrorMessage.
            var instalacion = EcpSchemaInstaller.TryInstall(csb.ConnectionString);
            if (instalacion.Ok)
            {
                _logger.LogInformation("[BridgePoolAdmin] [{Trace}] Esquema reaplicado en {Db}: {Scripts} scripts ({Creds})",
                    trace, entry.DbName, instalacion.ScriptsApplied, credDesc);
                return new
                {
                    ok = true,
                    dbName = entry.DbName,
                    scriptsApplied = instalacion.ScriptsApplied,
                    credsUsed = credDesc,
                    correlationId = trace
                };
            }

            // The full exception goes to the log only. The caller receives a generic message plus
            // a description of which credentials were used; the password is never included.
            _logger.LogError(instalacion.Exception, "[BridgePoolAdmin] [{Trace}] Reprovisionado fallo en {Db} ({Creds}): {Error}",
                trace, entry.DbName, credDesc, instalacion.ErrorMessage);
            return new
            {
                ok = false,
                dbName = entry.DbName,
                error = "No se pudieron aplicar los scripts del esquema (" + credDesc + ")",
                correlationId = trace
            };
        }

        // ── AGREGAR a instancia ──────────────────────────────────
        // Valida la solicitud y delega el alta completa al ActivadorComercial.
        public async Task<object> AgregarAsync(AddEmpresaRequest req, string usuario)
        {
            // LICENCIA: una base que aún no está en el registro cuenta como un equipo adicional
            // y se rechaza si ya se alcanzó el límite.
            try
            {
                // The license gate applies only to a database that is not yet in the registry. If
                // the request is null or the registry cannot be resolved, the gate still runs.
                var licenseSvcAdd = _sp.GetService(typeof(ILicenseService)) as ILicenseService;
                var poolAgregar = _sp.GetService(typeof(BridgePoolRegistry)) as BridgePoolRegistry;
                if (!(req != null && poolAgregar != null && poolAgregar.GetAll().Any(e => string.Equals(e.DbName, req.DbName, StringComparison.OrdinalIgnoreCase))))
                {
                    // A non-null reason means the limit blocks the activation. If the
                    // company-center service is missing, the `?.` yields null and the add goes
                    // ahead.
                    var motivoLicAdd = (_sp.GetService(typeof(EnlaceComercialPro.Services.Maestra.CentroEmpresas)) as EnlaceComercialPro.Services.Maestra.CentroEmpresas)?.NoPermiteActivar(
                        "pool_limit", licenseSvcAdd?.GetCachedLicense(), "agregar la base opcional");
                    if (motivoLicAdd != null)
                        return new { ok = false, error = motivoLicAdd };
                }
            }
            catch { /* sin servicio/consulta previa: no bloquear por fallo transitorio del catálogo */ }

            // No steps are added here. In the catch block this list is returned empty; the success
            // path returns the activator's own steps instead.
            var pasos = new List<string>();
            try
            {
                // The checks run from cheapest to most expensive. The instance check, which may
                // scan the network, runs only after all the format checks have passed.
                if (req == null || string.IsNullOrWhiteSpace(req.DbName) || string.IsNullOrWhiteSpace(req.DataSource))
                    return new { ok = false, error = "Faltan campos" };
                if (!BridgePoolStore.IsValidDatabaseName(req.DbName))
                    return new { ok = false, error = "Nombre de base inválido (solo letras, números, _ y -)" };
                // A blank EmpresaId is accepted. Only a non-blank value must pass the same
                // character rule as database names.
                if (!BridgePoolStore.IsValidDatabaseName(req.EmpresaId) && !string.IsNullOrWhiteSpace(req.EmpresaId))
                    return new { ok = false, error = "Identificador de empresa inválido (solo letras, números, _ y -)" };
                if (!BridgePoolStore.IsValidDataSource(req.DataSource))
                    return new { ok = false, error = "Instancia SQL inválida" };
                if (!await EstaInstanceDetectada(req.DataSource))
                    return new { ok = false, error = "Instancia SQL no detectada ni autorizada" };
                if (req.DisplayName != null && req.DisplayName.Length > 200)
                    return new { ok = false, error = "El nombre para mostrar es demasiado largo" };

                // The explicit string stays null when there is no base string, and the activator
                // then works without one. A malformed base string throws here and ends in the
                // generic "Desconocido" response.
                string? connExplicita = null;
                var baseConnStr = _config.GetConnectionString("DefaultConnection");
                if (!string.IsNullOrEmpty(baseConnStr))
                {
                    connExplicita = new SqlConnectionStringBuilder(baseConnStr)
                    {
                        InitialCatalog = req.DbName,
                        DataSource = req.DataSource
                    }.ConnectionString;
                }

                // The request is tagged with the origin "alta-pool-admin" and with the acting
                // user, and passed on to the activator.
                var resAct = await _activador.ActivarAsync(
                    new ActivadorComercial.Solicitud(
                        req.DbName,
                        req.DataSource,
                        req.Rfc,
                        req.DisplayName,
                        req.Port,
                        connExplicita,
                        "alta-pool-admin",
                        usuario));

                // On failure, the activator's error and audit steps are passed straight back to
                // the caller.
                if (!resAct.Ok)
                    return new { ok = false, error = resAct.Error, auditSteps = resAct.Pasos };

                // The message depends on two flags. YaEstaba says whether the database was already
                // in the pool, and TablasListas says whether the schema ended up ready, which
                // gives four different texts.
                return new
                {
                    ok = true,
                    serviceName = resAct.ServiceName,
                    port = resAct.Puerto,
                    statePath = resAct.StatePath,
                    persistedBackupPath = resAct.BackupPath,
                    totalPoolEntries = resAct.TotalPool,
                    serviceRunning = resAct.ServicioCorriendo,
                    schemaProvisioned = resAct.TablasListas,
                    schemaScriptCount = resAct.Scripts,
                    schemaProvisionError = resAct.ErrorTablas,
                    requiresPortalRestart = false,
                    yaEstaba = resAct.YaEstaba,
                    message = resAct.YaEstaba
                        ? (resAct.TablasListas
                            ? "La empresa ya estaba en el pool; servicio y tablas verificados."
                            : "La empresa ya estaba en el pool, pero las tablas no quedaron listas.")
                        : (resAct.TablasListas
                            ? "Empresa registrada, scripts aplicados y servicio corriendo."
                            : "Empresa registrada, pero las tablas no quedaron listas."),
                    auditSteps = resAct.Pasos
                };
            }
            catch (Exception ex)
            {
                // The trace id is created only on this failure path. Successful adds return no
                // correlation id.
                var trace = TraceId();
                _logger.LogError(ex, "[BridgePoolAdmin] Alta fallo espontaneo | trace={TraceId} | db={DbName}", trace, req?.DbName ?? "_sin_req_");
                return new { ok = false, error = "Desconocido", correlationId = trace, auditSteps = pasos };
            }
        }

        // ── QUITAR de instancia ──────────────────────────────────
        public async Task<object> QuitarAsync(RemoveEmpresaRequest req, string usuario)
        {
            var pasos = new List<string>();
            // One trace id is created up front and shared by every response and log line of this
            // removal.
            var trace = TraceId();
            try
            {

                // Unlike in `AgregarAsync`, an invalid name here is reported as "Faltan campos".
                if (req == null || !BridgePoolStore.IsValidDatabaseName(req.DbName))
                    return new { ok = false, error = "Faltan campos", correlationId = trace };

                var pool = await _poolStore.ListAsync();
                var target = pool.FirstOrDefault(p => string.Equals(p.DbName, req.DbName, StringComparison.OrdinalIgnoreCase));
                if (target is null)
                    return new { ok = false, error = $"'{req.DbName}' no está en el pool", correlationId = trace };
                pasos.Add($"Pool target: {target.DbName}, Empresa {target.EmpresaId}, Port {target.Port}");

                // Elevation is checked before anything is changed, so a non-elevated process
                // leaves the pool and the service untouched.
                if (!_serviceMgr.IsRunningElevated())
                    return new { ok = false, error = "La API debe correr elevada (admin)", correlationId = trace, auditSteps = pasos };

                // The service name follows the pattern `<DbName>_Bridge`, using the stored casing
                // of DbName.
                var serviceName = target.DbName + "_Bridge";
                // The pool entry is removed first. If that fails, nothing else is touched, and the
                // store's audit steps are returned.
                var r = await _poolStore.RemoveAsync(target.DbName);
                pasos.AddRange(r.StepsAudit);
                if (!r.Ok)
                {
                    _logger.LogWarning("[BridgePoolAdmin] [{Trace}] Baja pool: falla removiendo {Db} -> {Err}", trace, target.DbName, r.Error);
                    return new { ok = false, error = "No se pudo retirar la base del pool", correlationId = trace, auditSteps = pasos };
                }

                pasos.Add("Base retirada del pool");

                // The tenant is unregistered only after the pool removal has succeeded.
                _activador.Desregistrar(target.DbName, usuario);
                pasos.Add("Registro de tenant eliminado");

                // Si era default, promover
                try
                {
                    // The pool is read again after the removal. The first entry already marked
                    // IsDefault is synced into the activator. The code does not pick a new default
                    // itself, and if no entry is marked, nothing happens.
                    var pool2 = await _poolStore.ListAsync();
                    var nuevoDefault = pool2.FirstOrDefault(p => p.IsDefault);
                    if (nuevoDefault is { })
                    {
                        _activador.MarcarDefault(nuevoDefault.DbName);
                    }
                }
                catch (Exception ex) { _logger.LogWarning(ex, "[BridgePoolAdmin] [{Trace}] Sync default fallo tras baja", trace); }

                // IsServiceNameAvailable returning false means the service exists, so only then is
                // it deleted. If the name is free, cleanup counts as successful.
                bool serviceDeleted = true;
                if (_serviceMgr.IsServiceNameAvailable(serviceName) is false)
                {
                    serviceDeleted = await _serviceMgr.DeleteAsync(serviceName);
                    pasos.Add($"Servicio {serviceName} " + (serviceDeleted ? "eliminado" : "NO eliminado"));
                    if (!serviceDeleted) _logger.LogWarning("[BridgePoolAdmin] [{Trace}] Baja pool: fallo borrando servicio {Svc}", trace, serviceName);
                }
                else { pasos.Add($"Servicio {serviceName} ya no existe (era otro proceso)"); }

                // When the state directory is not requested for deletion, `stateDeleted` stays
                // true, so the outcome message treats it as clean.
                bool stateDeleted = true;
                string? stateDeleteNote = null;
                if (req.AlsoDeleteStateDir)
                {
                    // Rechazar state_dir que apunte fuera del prefijo esperado
                    // (previene path traversal).
                    if (!ReglasBridgePoolAdmin.TryCanonicalizarBajoRaiz(BridgePoolStore.StateBasePath, target.DbName, out var fullState))
                    {
                        stateDeleted = false;
                        stateDeleteNote = "StateDir rechazado por security prefix-check";
                        pasos.Add("StateDir → " + stateDeleteNote);
                        _logger.LogWarning("[BridgePoolAdmin] [{Trace}] Quitar: state_dir de {Db} rechazado por path traversal guard", trace, target.DbName);
                    }
                    else
                    {
                        try
                        {
                            if (Directory.Exists(fullState))
                            {
                                // The delete is recursive and removes the whole tree. A directory
                                // that is already missing is recorded as a step and is not treated
                                // as an error.
                                Directory.Delete(fullState, true);
                                pasos.Add($"StateDir {target.DbName} eliminado");
                            }
                            else
                            {
                                pasos.Add($"StateDir {target.DbName} no existe (no se borra)");
                            }
                        }
                        catch (Exception exState)
                        {
                            stateDeleted = false;
                            stateDeleteNote = "Eliminacion de StateDir fallo";
                            pasos.Add("StateDir → error al eliminar");
                            _logger.LogError(exState, "[BridgePoolAdmin] [{Trace}] Quitar: error borrando state_dir de {Db}", trace, target.DbName);
                        }
                    }
                }

                // Mensaje operativo explicito para el frontend
                string mensaje;
                // A failed service deletion takes precedence in the message, even if state cleanup
                // also failed. The state-only message appears only when the service was removed.
                if (serviceDeleted && stateDeleted)
                    mensaje = $"Base {target.DbName} retirada del pool y servicio Windows eliminado.";
                else if (serviceDeleted)
                    mensaje = $"Base {target.DbName} retirada del pool, pero quedo data local en disco (puede reusarse si se registra otra base igual)";
                else
                    mensaje = $"Base {target.DbName} retirada del pool, pero no se pudo borrar el servicio Windows";

                _logger.LogInformation("[BridgePoolAdmin] [{Trace}] AUDIT: base {Db} retirada del pool por {Usuario} — serviceDeleted={ServiceDeleted} stateDeleted={StateDeleted}", trace, target.DbName, usuario, serviceDeleted, stateDeleted);

                // `ok` is true once the pool entry is gone, even if service or directory cleanup
                // failed. Callers must read `serviceCleanup` and `stateDirCleanup` to see what was
                // left behind.
                return new
                {
                    ok = true,
                    removedDbName = target.DbName,
                    removedPort = target.Port,
                    persistedBackupPath = r.BackupPath,
                    totalPoolEntries = r.TotalEntriesAfter,
                    serviceCleanup = serviceDeleted,
                    stateDirCleanup = stateDeleted,
                    stateDirError = stateDeleteNote,
                    requiresPortalRestart = false,
                    message = mensaje,
                    correlationId = trace,
                    auditSteps = pasos
                };
            }
            catch (Exception ex)
            {
                // Unexpected errors still return the steps collected so far, which shows how far
                // the removal got before it failed.
                _logger.LogError(ex, "[BridgePoolAdmin] [{Trace}] Quitar fallo espontaneo | db={DbName}", trace, req?.DbName ?? "_sin_req_");
                return new { ok = false, error = "Desconocido", correlationId = trace, auditSteps = pasos };
            }
        }
    }
}
