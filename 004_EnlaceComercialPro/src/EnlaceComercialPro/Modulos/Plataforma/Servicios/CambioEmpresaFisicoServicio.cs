/*
 * Switches the application's active company database in a fixed order. The requested name and data
 * source must match a registered company. A bridge service is asked to switch. Only after it
 * agrees is the local connection string rewritten in the settings file, configuration reloaded,
 * embedded migrations run and the tables counted. If the local rewrite throws, the bridge is asked
 * to return to the database read from configuration before the switch. A process-wide semaphore
 * makes switches strictly one at a time.
 */
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using DbUp;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;


public sealed class CambioEmpresaFisicoServicio
{
    private readonly IEmpresaDiscoveryService _discovery;
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly IConfiguration _config;
    private readonly ILogger<CambioEmpresaFisicoServicio> _logger;
    private readonly SchemaCacheService _schemaCache;
    /// <summary>
    /// Static, so it is shared by every instance; a count of one means at most one switch runs in
    /// the whole process.
    /// </summary>
    private static readonly SemaphoreSlim _candadoCambio = new(1, 1);

    public CambioEmpresaFisicoServicio(
        IEmpresaDiscoveryService discovery,
        BridgeHttpClientFactory bridgeFactory,
        IConfiguration config,
        ILogger<CambioEmpresaFisicoServicio> logger,
        SchemaCacheService schemaCache)
    {
        _discovery = discovery;
        _bridgeFactory = bridgeFactory;
        _config = config;
        _logger = logger;
        _schemaCache = schemaCache;
    }

    /// <summary>
    /// Builds a failure result whose body is an anonymous object and whose raw text is null; with
    /// conDetalle the same message is repeated under details.
    /// </summary>
    private static RespuestaCambioEmpresa CrearError(int estado, string code, string error, bool conDetalle = false)
    {
        var body = conDetalle
            ? new { success = false, code, error, details = error }
            : (object)new { success = false, code, error };
        return new RespuestaCambioEmpresa(estado, body, null);
    }

    public async Task<RespuestaCambioEmpresa> CambiarAsync(string dbName, string? dataSource, string switchedBy, CancellationToken ct)
    {
        // A zero wait tries the lock without queuing, so a second concurrent caller gets 409 at
        // once. This sits outside the try, so the finally release only runs after the lock was
        // actually taken.
        if (!await _candadoCambio.WaitAsync(0, ct))
            return CrearError(409, "switch_in_progress", "Otro cambio de empresa esta en curso. Intentar de nuevo en un momento.");

        try
        {
            var lista = await _discovery.ListarEmpresasAsync(false, ct);
            // The pair comparison is exact, null included: a company registered as ("Ventas",
            // null) matches only a null dataSource, not an empty string.
            var destino = lista.Select(e => (e.DbName, e.DataSource));
            if (!destino.Contains((dbName, dataSource)))
                return CrearError(400, "not_registered", $"La empresa '{dbName}' no esta registrada en el sistema.");

            string? oldDbName = null;
            string? oldDataSource = null;
            // The previous catalog and server are read only for logging and rollback. A failure
            // here is just logged, leaving both null, and any later rollback then reports
            // rollback_failed.
            try
            {
                var current = _config.GetConnectionString("ComercialPro");
                if (!string.IsNullOrEmpty(current))
                {
                    var b = new SqlConnectionStringBuilder(current);
                    oldDbName = b.InitialCatalog;
                    oldDataSource = b.DataSource;
                }
            }
            catch (Exception exAntes)
            {
                _logger.LogWarning(exAntes, "No se pudo leer el contexto anterior antes del cambio de empresa.");
            }

            // The client is disposed when the method returns and is reused by RevertirAsync. If
            // the 15-minute timeout expires, TaskCanceledException is thrown and becomes the 504
            // below; cancellation through ct takes the same path.
            var http = _bridgeFactory.Create();
            using var _ = http;
            http.Timeout = TimeSpan.FromMinutes(15);

            var json = System.Text.Json.JsonSerializer.Serialize(new {
                dbName = dbName,
                dataSource = dataSource,
                user = switchedBy,
                warmUp = true
            });
            using var content = new StringContent(json, System.Text.Encoding.UTF8, "application/json");

            _logger.LogInformation("Cambio de empresa solicitado: {OldDb} -> {NewDb} por {SwitchedBy}.",
                oldDbName ?? "desconocido", dbName, switchedBy);
            // Any non-success status from the bridge is passed back to the caller unchanged, with
            // the bridge's own body and nothing local modified.
            var response = await http.PostAsync(BridgeEndpoints.BridgeSetEmpresa, content, ct);
            var body = await response.Content.ReadAsStringAsync(ct);

            if (response.IsSuccessStatusCode)
            {
                try
                {
                    // Only errors that escape this call trigger a rollback: a missing connection
                    // string, an unreadable or unwritable settings file, or a failed lock.
                    // Migration errors are caught inside it.
                    ActualizarConnectionString(dbName, dataSource);
                    _logger.LogInformation("Connection string de EnlaceComercialPro actualizada: {DbName}.", dbName);

                    try
                    {
                        // Re-applies catalog and server on top of the reloaded value, so the count
                        // targets the new database even when the configuration was not reloaded.
                        // The null-forgiving operator relies on ActualizarConnectionString having
                        // thrown if the string were missing.
                        var cb2 = new SqlConnectionStringBuilder(_config.GetConnectionString("ComercialPro")!) { InitialCatalog = dbName };
                        if (!string.IsNullOrEmpty(dataSource)) cb2.DataSource = dataSource;
                        // The table list is only counted for the log; a failure here is
                        // deliberately non-fatal and does not roll back.
                        var tablas = MetadataSchemaService.ListarTablas(cb2.ConnectionString);
                        _logger.LogInformation("Esquema leido de {DbName}: {TablasCount} tablas disponibles.", dbName, tablas.Count);
                    }
                    catch (Exception exMeta)
                    {
                        _logger.LogWarning(exMeta, "No se pudo leer el esquema de {DbName} (no critico, solo no se cachea el conteo).", dbName);
                    }
                }
                catch (Exception exCs)
                {
                    _logger.LogError(exCs, "No se pudo actualizar la connection string. Revirtiendo al contexto anterior ({Old}).", oldDbName ?? "desconocido");
                    return await RevertirAsync(http, dbName, oldDbName, oldDataSource, switchedBy, ct);
                }

                // Caches are cleared only on full success, so a rejected or rolled-back switch
                // keeps them.
                _discovery.InvalidateCache();
                _schemaCache?.InvalidateAll();
                _logger.LogInformation("Cambio de empresa completado: {DbName}.", dbName);
                // Success echoes the bridge's status code and raw body instead of building a local
                // body.
                return new RespuestaCambioEmpresa((int)response.StatusCode, null, body);
            }

            _logger.LogWarning("Bridge rechazo el cambio de empresa a {DbName}: HTTP {Status}. Body: {Body}",
                dbName, (int)response.StatusCode, body);
            return new RespuestaCambioEmpresa((int)response.StatusCode, null, body);
        }
        catch (HttpRequestException ex)
        {
            _logger.LogError(ex, "Error de red al llamar al Bridge para cambiar empresa.");
            return CrearError(502, "bridge_unreachable", "No se pudo contactar al Bridge.");
        }
        catch (TaskCanceledException)
        {
            _logger.LogWarning("Timeout al llamar al Bridge para cambiar empresa.");
            return CrearError(504, "bridge_timeout", "El Bridge tardo demasiado en responder.");
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Excepcion al cambiar empresa.");
            return CrearError(500, "switch_failed", "Error interno al cambiar de empresa.");
        }
        finally
        {
            _candadoCambio.Release();
        }
    }

    /// <summary>
    /// Always returns 500; the code field shows the outcome. switch_primary_failed means both sides
    /// are back on the old database; rollback_failed means the bridge may still point at the new
    /// one.
    /// </summary>
    private async Task<RespuestaCambioEmpresa> RevertirAsync(HttpClient http, string dbName, string? oldDbName, string? oldDataSource, string switchedBy, CancellationToken ct)
    {
        if (string.IsNullOrEmpty(oldDbName))
        {
            _logger.LogError("No hay contexto anterior disponible para revertir el cambio a {DbName}.", dbName);
            return CrearError(500, "rollback_failed", "El cambio fallo y no hay contexto anterior para revertir.", true);
        }

        try
        {
            // Unlike the forward request, warmUp is omitted and the user is tagged with "
            // (rollback)".
            var revertJson = System.Text.Json.JsonSerializer.Serialize(new {
                dbName = oldDbName,
                dataSource = oldDataSource,
                user = switchedBy + " (rollback)"
            });
            using var revertContent = new StringContent(revertJson, System.Text.Encoding.UTF8, "application/json");

            var response = await http.PostAsync(BridgeEndpoints.BridgeSetEmpresa, revertContent, ct);
            if (response.IsSuccessStatusCode)
            {
                _logger.LogInformation("Bridge revertido a la empresa anterior {OldDb}.", oldDbName);
                return CrearError(500, "switch_primary_failed", $"No se pudo actualizar {dbName}. Bridge y EnlaceComercialPro mantienen la BD anterior {oldDbName}.", true);
            }

            var respuesta = await response.Content.ReadAsStringAsync(ct);
            _logger.LogError("Fallo crítico: Bridge quedó en {DbName} pero rollback falló. HTTP {Status}. Body: {Body}",
                dbName, (int)response.StatusCode, respuesta);
            return CrearError(500, "rollback_failed", $"El Bridge quedo en {dbName} pero no se pudo revertir correctamente. Contacte al administrador.", true);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Fallo crítico al revertir el Bridge después de intentar cambiar a {NewDb}.", dbName);
            return CrearError(500, "rollback_failed", $"El Bridge quedo en {dbName} pero no se pudo revertir correctamente. Contacte al administrador.", true);
        }
    }

    /// <summary>
    /// Rewrites ConnectionStrings:ComercialPro in the settings file, keeping every other key, then
    /// reloads configuration and applies migrations, all while holding the settings-file write
    /// lock.
    /// </summary>
    private void ActualizarConnectionString(string nuevoDbName, string? nuevoDataSource)
    {
        var cadena = _config.GetConnectionString("ComercialPro");
        if (string.IsNullOrEmpty(cadena))
            throw new InvalidOperationException("No hay connection string 'ComercialPro' configurada.");

        // Only catalog and, when supplied, server change; credentials and other options come from
        // the current string. An empty nuevoDataSource keeps the existing server.
        var builder = new SqlConnectionStringBuilder(cadena) { InitialCatalog = nuevoDbName };
        if (!string.IsNullOrEmpty(nuevoDataSource)) builder.DataSource = nuevoDataSource;
        cadena = builder.ConnectionString;

        using (AppSettingsArchivo.BloquearEscritura(10000))
        {
            var ruta = ObtenerRutaAppSettings();
            var directorio = Path.GetDirectoryName(ruta);
            if (!string.IsNullOrEmpty(directorio))
                Directory.CreateDirectory(directorio);

            // A missing file or a literal JSON null starts from an empty object. A non-object root
            // makes AsObject throw, which the caller turns into a rollback.
            var raiz = File.Exists(ruta)
                ? JsonNode.Parse(File.ReadAllText(ruta, Encoding.UTF8))?.AsObject() ?? new JsonObject()
                : new JsonObject();
            if (raiz["ConnectionStrings"] == null)
                raiz["ConnectionStrings"] = new JsonObject();
            raiz["ConnectionStrings"]!["ComercialPro"] = cadena;

            try
            {
                // Rewrites the whole file indented. Access denial is rethrown with guidance so the
                // caller's rollback log carries a usable message.
                File.WriteAllText(ruta, raiz.ToJsonString(new JsonSerializerOptions { WriteIndented = true }), Encoding.UTF8);
            }
            catch (UnauthorizedAccessException ex)
            {
                throw new InvalidOperationException(
                    $"No se pudo escribir '{ruta}': acceso denegado. " +
                    $"Otorgue permisos de escritura sobre '{ruta}' a la cuenta del servicio " +
                    "o ejecute la aplicacion con privilegios suficientes.", ex);
            }

            // Reload happens only when the injected configuration is a root; otherwise readers
            // keep the old value until something else reloads it.
            if (_config is IConfigurationRoot root)
            {
                root.Reload();
                _logger.LogInformation("Configuracion recargada con la empresa {DbName}.", nuevoDbName);
            }

            try
            {
                // Runs every embedded .sql script except those under the Manual prefix, each in
                // its own transaction. DbUp's journal skips scripts already recorded in the target
                // database.
                var resultado = DeployChanges.To
                    .SqlDatabase(cadena)
                    .WithScriptsEmbeddedInAssembly(Assembly.GetExecutingAssembly(),
                        name => name.EndsWith(".sql", StringComparison.Ordinal)
                                && !name.StartsWith("EnlaceComercialPro.Scripts.Manual.", StringComparison.Ordinal))
                    .WithTransactionPerScript()
                    .LogToNowhere()
                    .Build()
                    .PerformUpgrade();
                // A failed upgrade, or an exception thrown by it, is only logged. The switch still
                // counts as successful and no rollback happens.
                if (resultado.Successful)
                    _logger.LogInformation("Migraciones aplicadas en la nueva empresa.");
                else
                    _logger.LogWarning("Migraciones con errores: " + resultado.Error.Message);
            }
            catch (Exception exMigracion)
            {
                _logger.LogError(exMigracion, "No se pudieron aplicar las migraciones en la nueva empresa.");
            }
        }
    }

    /// <summary>
    /// Path resolution is delegated so it matches the file guarded by BloquearEscritura.
    /// </summary>
    private static string ObtenerRutaAppSettings() => AppSettingsArchivo.ObtenerRuta();
}
