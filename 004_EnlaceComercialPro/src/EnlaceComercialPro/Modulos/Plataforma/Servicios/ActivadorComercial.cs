/*
 * Activates a company database on the host in a fixed order: read the pool, re-register and return
 * if the company is already there, otherwise run readiness checks, seed the state file, create the
 * Bridge service, add the pool entry, install the SYNC tables, then start the service and register
 * the company. Each step appends text to Resultado.Pasos, so the caller gets an audit trail
 * whether the run finishes or stops early. One semaphore keeps two activations from reading the
 * pool and choosing ports at the same time. Desregistrar and MarcarDefault work only on the
 * registry and never touch the service or the pool store.
 */
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Activa una empresa comercial nueva en el host. Verifica que la aplicación corra
/// elevada, que el nombre de servicio y el puerto estén libres y que exista el
/// binario del Bridge. Después siembra el state file, crea el servicio del Bridge,
/// da de alta la empresa en el pool, crea las tablas del SYNC cuando hay conexión
/// de tablas, arranca el servicio y la registra como activa. Un mutex serializa
/// las activaciones.
/// </summary>
public sealed class ActivadorComercial
{
    // Ruta del binario del Bridge.
    public const string BinarioBridge = "C:\\Program Files\\EnlaceComercialPro\\SDKBridge\\SDKEnlaceComercialPro.exe";

    private readonly BridgeServiceManager _servicios;
    private readonly StateFileSeeder _estado;
    private readonly BridgePoolStore _store;
    private readonly BridgePoolRegistry _registro;
    private readonly CentroEmpresas _centro;
    private readonly ILogger<ActivadorComercial> _log;
    /// <summary>
    /// A single permit: ActivarAsync holds it from reading the pool until it returns, so concurrent
    /// calls run one after another instead of competing for the same port or pool entry.
    /// </summary>
    private readonly SemaphoreSlim _mutex = new(1, 1);

    public ActivadorComercial(BridgeServiceManager servicios, StateFileSeeder estado,
        BridgePoolStore store, BridgePoolRegistry registro, CentroEmpresas centro,
        ILogger<ActivadorComercial> log)
    {
        _servicios = servicios;
        _estado = estado;
        _store = store;
        _registro = registro;
        _centro = centro;
        _log = log;
    }

    /// <summary>
    /// Datos para activar una empresa nueva.
    /// </summary>
    public sealed record Solicitud(
        string DbName,
        string DataSource,
        string? Rfc,
        string? Nombre,
        int? Puerto,
        string? ConexionTablas,
        string? CredsTablas,
        string? Usuario);

    /// <summary>
    /// Outcome returned to the caller. Ok false with Error set means a hard stop, while ErrorTablas
    /// can be set on an activation that still ends with Ok true.
    /// </summary>
    public sealed class Resultado
    {
        public bool Ok { get; set; }
        public string? Error { get; set; }
        public bool YaEstaba { get; set; }
        public string ServiceName { get; set; } = "";
        public int Puerto { get; set; }
        public string? StatePath { get; set; }
        public string? BackupPath { get; set; }
        public int TotalPool { get; set; }
        public bool ServicioCorriendo { get; set; }
        public bool TablasListas { get; set; }
        public int Scripts { get; set; }
        public string? ErrorTablas { get; set; }
        public List<string> Pasos { get; } = new();
    }

    /// <summary>Activa la empresa:
    /// 1. Verificaciones previas (elevación, nombre de servicio, puerto, binario).
    /// 2. Se siembra el state file.
    /// 3. Se crea el servicio del Bridge.
    /// 4. Se da de alta en el pool; si falla, se borra el servicio recién creado.
    /// 5. Se crean las tablas del SYNC si hay conexión de tablas.
    /// 6. Se arranca el servicio y se registra la empresa como activa.
    /// Idempotente: re-activar una empresa ya en el pool no duplica nada.</summary>
    public async Task<Resultado> ActivarAsync(Solicitud s)
    {
        // The service name comes from the database name, so DbName Ventas gives enlace_Ventas. It
        // is set before any check so that Fail messages and logs can name it.
        var r = new Resultado { ServiceName = $"enlace_{s.DbName}" };
        // Awaited before the try, so the finally only releases a permit that was actually
        // acquired.
        await _mutex.WaitAsync();
        try
        {
            var pool = await _store.ListAsync();
            // The match ignores case, so VENTAS and ventas count as the same company.
            var existente = pool.FirstOrDefault(p => p.DbName.Equals(s.DbName, StringComparison.OrdinalIgnoreCase));
            if (existente is not null)
            {
                r.YaEstaba = true;
                r.Puerto = existente.Port;
                r.TotalPool = pool.Count;
                // Re-registers with the stored entry's own EmpresaId, name, RFC and port, and
                // ignores any new values in the request.
                RegistrarEnCentro(existente.EmpresaId, existente.DisplayName, existente.Rfc, existente.DbName, existente.DataSource, existente.Port);
                // Because of the short-circuit, a start is only attempted when the name reports as
                // not available, meaning something already holds it. Otherwise the service is
                // reported as not running and nothing is created.
                r.ServicioCorriendo = !_servicios.IsServiceNameAvailable(r.ServiceName)
                    && await _servicios.EnsureRunningAsync(r.ServiceName);
                r.TablasListas = true;
                _centro.Cambiar("RegistroEmpresas", existente.DbName, existente.DisplayName, existente.Rfc, "activo", s.Usuario);
                r.Pasos.Add($"La empresa ya estaba en el pool; servicio {(r.ServicioCorriendo ? "corriendo" : "sin arrancar")}.");
                r.Ok = true;
                return r;
            }

            // A blank or whitespace-only name falls back to the database name, and a null RFC
            // becomes an empty string.
            var nombre = string.IsNullOrWhiteSpace(s.Nombre) ? s.DbName : s.Nombre!;
            var rfc = s.Rfc ?? "";
            // When no port is requested, one is suggested between 5500 and 5599, with the ports
            // already used in the pool passed in.
            r.Puerto = s.Puerto ?? _servicios.SuggestNextPort(5500, 5599, pool.Select(p => p.Port));
            r.Pasos.Add($"Puerto: {r.Puerto}");

            // These checks run before anything is written, so a failure here leaves the host as it
            // was.
            if (!_servicios.IsRunningElevated())
                return Fail(r, "El administrador de Windows se está ejecutando sin permisos."
                    + " El cliente SQL no puede crear el servicio del Bridge ni escribir ACL SQL."
                    + " Vuelva a levantar la aplicación OPÉRALO con permisos administrativos.");

            if (!_servicios.IsServiceNameAvailable(r.ServiceName))
                return Fail(r, $"El nombre de servicio {r.ServiceName} está ocupado por algo que"
                    + $" no es servicio del Bridge — libera {r.ServiceName} o renombra el servicio primero.");
            // An explicitly requested Puerto goes through the same check, so a port already in use
            // stops the activation either way.
            if (!_servicios.IsPortAvailable(r.Puerto))
                return Fail(r, $"El puerto {r.Puerto} está ocupado por otro proceso — libéralo o elige otro puerto.");

            if (!File.Exists(BinarioBridge))
                return Fail(r, "No se encontró el binario del Bridge en este equipo.");

            var seed = await _estado.SeedAsync(new StateFileSeeder.SeedOptions(
                s.DbName, s.DataSource, rfc, nombre, s.Usuario));
            if (!seed.Ok) return Fail(r, "No se pudo sembrar el state file.", $"seed: {seed.Error}");
            r.StatePath = seed.Path;
            r.Pasos.Add($"state file: {seed.Path}");

            // Environment given to the service process, carrying the port, database and data
            // source it should use.
            var entorno = new Dictionary<string, string>
            {
                ["BRIDGE_PORT"] = r.Puerto.ToString(),
                ["BRIDGE_DB"] = s.DbName,
                ["BRIDGE_DATASOURCE"] = s.DataSource,
                ["Principal"] = s.DbName,
            };
            var svc = await _servicios.CreateAsync(new BridgeServiceManager.CreateServiceOptions(
                r.ServiceName, $"Bridge {s.DbName}", BinarioBridge, "Principal", s.DbName,
                EnvVars: entorno));
            // The service's own audit steps are copied in before the Ok check, so they appear even
            // when creation fails.
            r.Pasos.AddRange(svc.StepsAudit);
            if (!svc.Ok) return Fail(r, "No se pudo crear el servicio del Bridge.", $"servicio: {svc.ErrorMessage}");

            var alta = await _store.AddAsync(new BridgePoolStore.BridgePoolEntry(s.DbName, nombre, rfc, s.DbName, s.DataSource, r.Puerto, false));
            r.Pasos.AddRange(alta.StepsAudit);
            if (!alta.Ok)
            {
                // The service just created is deleted so that a retry does not find its name
                // taken. The seeded state file is not removed here.
                await _servicios.DeleteAsync(r.ServiceName);
                return Fail(r, "No se pudo dar de alta la empresa en el pool.", $"pool: {alta.Error}");
            }
            r.BackupPath = alta.BackupPath;
            r.TotalPool = alta.TotalEntriesAfter;

            // A failure to install tables does not stop the activation. It is logged and recorded
            // in ErrorTablas, and the company is still activated.
            if (!string.IsNullOrWhiteSpace(s.ConexionTablas))
            {
                var tablas = EcpSchemaInstaller.TryInstall(s.ConexionTablas);
                r.TablasListas = tablas.Ok;
                r.Scripts = tablas.ScriptsApplied;
                if (tablas.Ok)
                {
                    r.Pasos.Add($"Tablas del SYNC listas: {tablas.ScriptsApplied} scripts aplicados para {s.CredsTablas}");
                }
                else
                {
                    r.ErrorTablas = "No se pudieron crear las tablas del SYNC.";
                    r.Pasos.Add($"Aviso: faltan las tablas del SYNC para {s.CredsTablas}; no se podrá sincronizar mientras no se reparen.");
                    _log.LogError(tablas.Exception, "No se pudieron crear las tablas del SYNC de {Db} ({Creds}): {Error}",
                        s.DbName, s.CredsTablas, tablas.ErrorMessage);
                }
            }
            else
            {
                r.ErrorTablas = "Sin conexión de tablas: no se crearon las tablas del SYNC.";
            }

            // The start is attempted only after the pool entry and tables are handled. If it does
            // not start, that is reported in Pasos, but the result still ends with Ok true.
            r.ServicioCorriendo = await _servicios.EnsureRunningAsync(r.ServiceName);
            r.Pasos.Add($"Servicio del Bridge: {(r.ServicioCorriendo ? "corriendo" : "no arrancó")}");
            // New companies are registered with DbName as their EmpresaId.
            RegistrarEnCentro(s.DbName, nombre, rfc, s.DbName, s.DataSource, r.Puerto);
            // The tables error text, if any, is passed along with the active status.
            _centro.Cambiar("RegistroEmpresas", s.DbName, nombre, rfc, "activo", s.Usuario, r.ErrorTablas);
            r.Pasos.Add("COORDINACIÓN: le informe al cliente que ya puede iniciar sesión en OPÉRALO en este dispositivo.");

            _log.LogInformation("Activación comercial completa: {Usuario} · {Db} · puerto {Port} · servicio={Svc} · tablas={Tab}",
                s.Usuario, s.DbName, r.Puerto, r.ServicioCorriendo, r.TablasListas);
            r.Ok = true;
            return r;
        }
        finally
        {
            _mutex.Release();
        }
    }

    /// <summary>Quita la empresa del registro del pool y la marca inactiva en
    /// RegistroEmpresas. El servicio del Bridge no se toca. Idempotente.</summary>
    public void Desregistrar(string dbName, string usuario)
    {
        // The registry entry is looked up only to get its EmpresaId. When none matches, the
        // database name itself is passed to Unregister.
        var entry = _registro.GetAll().FirstOrDefault(e => e.DbName.Equals(dbName, StringComparison.OrdinalIgnoreCase));
        _registro.Unregister(entry?.EmpresaId ?? dbName);
        // A failure to mark the company inactive is only logged, so the registry removal above
        // stands either way.
        try { _centro.Cambiar("RegistroEmpresas", dbName, entry?.DisplayName, entry?.Rfc, "inactivo", usuario); } catch (Exception ex) { _log.LogWarning(ex, "No se pudo marcar inactivo en RegistroEmpresas para {Db}.", dbName); }
    }

    /// <summary>Marca como predeterminada la empresa registrada con esa BD; sin
    /// efecto si no está en el registro.</summary>
    public void MarcarDefault(string dbName)
    {
        // The lookup ignores case, and no match means nothing changes.
        var entry = _registro.GetAll().FirstOrDefault(e => e.DbName.Equals(dbName, StringComparison.OrdinalIgnoreCase));
        if (entry is not null) _registro.SetDefault(entry.EmpresaId);
    }

    private void RegistrarEnCentro(string empresaId, string nombre, string? rfc, string dbName, string dataSource, int puerto)
        => _registro.Register(new BridgePoolRegistry.BridgeEndpoint
        {
            EmpresaId = empresaId, DisplayName = nombre, Rfc = rfc, DbName = dbName, DataSource = dataSource, Port = puerto,
        });

    /// <summary>Error duro en medio de la activación: queda la pista en el log del
    /// host y se devuelve el resultado fallido.</summary>
    private Resultado Fail(Resultado r, string mensaje, string? detalle = null)
    {
        // Only failures with a detail are logged. The readiness checks in ActivarAsync call Fail
        // without one and leave no log entry.
        if (detalle is not null) _log.LogWarning("Activación comercial detenida ({Svc}): {Detalle}", r.ServiceName, detalle);
        r.Ok = false;
        r.Error = mensaje;
        return r;
    }
}
