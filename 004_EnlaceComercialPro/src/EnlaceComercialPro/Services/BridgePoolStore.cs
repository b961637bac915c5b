/*
 * Keeps a JSON array of database entries inside one settings file and changes it under a named
 * mutex shared between processes. The file path is chosen once, when the type is first used. Each
 * public method takes the mutex, reads and parses the whole file, and releases the mutex when the
 * handle is disposed at the end of the method. The add and remove methods copy the raw text to a
 * backup and hash every other top-level property. They then write the new JSON, re-read it and
 * compare the hashes. They return a result record with a step log instead of throwing.
 */
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Store atómico del appsettings BridgeDatabases:Pool.
///
/// Protocolo:
/// 1. Lee el JSON actual bajo un mutex con nombre (compartido entre procesos).
/// 2. Verifica que no exista entry con mismo DbName ni con mismo Port.
/// 3. Escribe backup con timestamp ANTES de modificar.
/// 4. Modifica el nodo Pool in-memory y escribe el archivo.
/// 5. Verify-before-rollback: tras el write, recarga el archivo + reparsea +
///    compara el hash de las demás secciones con el previo. Si difiere → rollback
///    desde el backup.
/// </summary>
public class BridgePoolStore
{
    /// <summary>
    /// Nullable, and every use goes through `?.`, so a null logger only turns logging off.
    /// </summary>
    private readonly ILogger<BridgePoolStore>? _logger;

    /// <summary>
    /// Applies to DbName and EmpresaId in ValidateEntry and to the dbName passed to RemoveAsync. A
    /// 64-character name passes and a 65-character one is rejected.
    /// </summary>
    private const int MaxTokenLength = 64;
    /// <summary>
    /// Both bounds are inclusive in ValidateEntry. Port 80 is rejected, while 1024 and 65535 are
    /// accepted.
    /// </summary>
    private const int MinPort = 1024;
    private const int MaxPort = 65535;

    /// <summary>
    /// Resolved once during static initialization. A settings file that appears later is not picked
    /// up until the process restarts.
    /// </summary>
    private static readonly string AppSettingsPath = ResolveAppSettingsPath();
    /// <summary>
    /// A relative path, so backups land under the process's current working directory rather than
    /// next to the settings file.
    /// </summary>
    private static readonly string BackupDirectory = "appsettings-backups";
    /// <summary>
    /// Only ASCII letters, digits and underscore, with no length limit of its own. This also keeps
    /// DbName free of path separators when it is embedded in the backup file name.
    /// </summary>
    private static readonly Regex AllowedToken = new Regex(@"^[A-Za-z0-9_]+$", RegexOptions.Compiled);

    /// <summary>
    /// Resuelve la ruta del appsettings a usar.
    ///
    /// Probe-order:
    ///   1. appsettings.Production.json en BaseDirectory.
    ///   2. appsettings.json en BaseDirectory.
    ///   3. appsettings.Production.json en BaseDirectory/..
    ///   4. appsettings.json en BaseDirectory/..
    ///   5. Fallback BaseDirectory/appsettings.Production.json.
    /// </summary>
    internal static string ResolveAppSettingsPath()
    {
        var baseDir = AppContext.BaseDirectory;
        // GetFullPath collapses the "..": a base directory of /app/bin/ gives a parent of /app.
        var parent = Path.GetFullPath(Path.Combine(baseDir, ".."));

        // 1) Producción: archivos al mismo nivel que el ejecutable
        var prodSameDir = Path.Combine(baseDir, "appsettings.Production.json");
        // The first existing file wins. Production beats plain appsettings.json in the same
        // folder, and any file beside the executable beats both files one level up.
        if (File.Exists(prodSameDir)) return prodSameDir;

        var jsonSameDir = Path.Combine(baseDir, "appsettings.json");
        if (File.Exists(jsonSameDir)) return jsonSameDir;

        // 2) Dev: archivos uno hacia arriba
        var prodParentDir = Path.Combine(parent, "appsettings.Production.json");
        if (File.Exists(prodParentDir)) return prodParentDir;

        var jsonParentDir = Path.Combine(parent, "appsettings.json");
        if (File.Exists(jsonParentDir)) return jsonParentDir;

        // 3) Default canónico
        return prodSameDir;
    }

    public BridgePoolStore(ILogger<BridgePoolStore> logger)
    {
        _logger = logger;
    }

    /// <summary>
    /// Lee el Pool actual. Devuelve lista vacía si la sección no existe o el archivo está corrompido.
    /// </summary>
    public async Task<IReadOnlyList<BridgePoolEntry>> ListAsync()
    {
        try
        {
            // Readers take the same mutex as writers, so a listing does not interleave with an add
            // or remove running through this store. A timeout throws and lands in the outer catch.
            using var mtx = await AcquireMutexAsync(30_000);
            if (!File.Exists(AppSettingsPath))
                return Array.Empty<BridgePoolEntry>();

            var raw = await File.ReadAllTextAsync(AppSettingsPath);
            // AsObject throws if the root is an array or a value. That failure, like a parse
            // error, ends in the outer catch and an empty list.
            var json = JsonNode.Parse(raw)?.AsObject();
            if (json == null) return Array.Empty<BridgePoolEntry>();

            // The key is one top-level property whose name literally contains the colon, not a
            // Pool child of a BridgeDatabases object.
            var pool = json["BridgeDatabases:Pool"]?.AsArray();
            if (pool == null) return Array.Empty<BridgePoolEntry>();

            var result = new List<BridgePoolEntry>();
            foreach (var node in pool)
            {
                // Array items that are not objects, such as numbers or nulls, are dropped without
                // logging.
                if (node is not JsonObject obj) continue;
                try
                {
                    // Missing fields become "" or 0. A field of the wrong JSON type makes GetValue
                    // throw, so a Port stored as the string "1433" drops the whole entry.
                    // IsDefault is true only when its text parses as true, such as true or "True".
                    // A missing or other value counts as false.
                    result.Add(new BridgePoolEntry(
                        EmpresaId: obj["EmpresaId"]?.GetValue<string>() ?? "",
                        DisplayName: obj["DisplayName"]?.GetValue<string>() ?? "",
                        Rfc: obj["Rfc"]?.GetValue<string>() ?? "",
                        DbName: obj["DbName"]?.GetValue<string>() ?? "",
                        DataSource: obj["DataSource"]?.GetValue<string>() ?? "",
                        Port: obj["Port"]?.GetValue<int>() ?? 0,
                        IsDefault: bool.TryParse(obj["IsDefault"]?.ToString(), out var isd) && isd));
                }
                catch (Exception parseEx)
                {
                    // Una entry malformada se omite; logueamos la degradación para diagnóstico.
                    _logger?.LogDebug(parseEx, "BridgePoolStore: entry malformada omitida durante parse");
                }
            }
            return result;
        }
        catch (Exception ex)
        {
            // Every whole-file failure, including a mutex timeout or invalid JSON, returns the
            // same empty list as a missing section.
            _logger?.LogError(ex, "BridgePoolStore.ListAsync falló");
            return Array.Empty<BridgePoolEntry>();
        }
    }

    /// <summary>
    /// Agrega un nuevo entry. Falla si:
    /// - El entry no es válido.
    /// - Ya existe un entry con el mismo DbName o el mismo Port.
    /// - El verify tras el write falla (rollback automático).
    /// </summary>
    public async Task<AddResult> AddAsync(BridgePoolEntry entry)
    {
        // Step tags are appended as each stage completes and returned on every path. The last tag
        // shows how far a failed call got.
        var stepsAudit = new List<string>();
        try
        {
            // Validar inputs
            var validationError = ValidateEntry(entry);
            // Validation runs before the mutex, so malformed input never waits on the lock or
            // touches the file.
            if (validationError != null)
                return new AddResult(false, validationError, null, 0, stepsAudit);

            // 1) Acquire mutex
            using var mtx = await AcquireMutexAsync(30_000);
            stepsAudit.Add("mutex-acquired");

            // Adding never creates the settings file; a missing file is reported as a failure.
            if (!File.Exists(AppSettingsPath))
                return new AddResult(false, "No existe el archivo de configuración: " + AppSettingsPath, null, 0, stepsAudit);

            var raw = await File.ReadAllTextAsync(AppSettingsPath, Encoding.UTF8);
            var root = JsonNode.Parse(raw)?.AsObject();
            if (root == null)
                return new AddResult(false, "El archivo de configuración no contiene un objeto JSON válido.", null, 0, stepsAudit);

            // 2) Backup antes de modificar
            Directory.CreateDirectory(BackupDirectory);
            // The name combines the UTC time to the second, the operation and the DbName, for
            // example appsettings.bak-yyyyMMdd-HHmmss-add-Sales_01.json.
            var backupPath = Path.Combine(BackupDirectory, $"appsettings.bak-{DateTime.UtcNow:yyyyMMdd-HHmmss}-add-{entry.DbName}.json");
            // Writes the exact text that was read, as UTF-8 without a byte order mark, so a
            // rollback restores the pre-change content.
            File.WriteAllText(backupPath, raw, new UTF8Encoding(false));
            stepsAudit.Add("backup:" + Path.GetFileName(backupPath));

            // 3) Modificar el nodo in-memory
            if (root["BridgeDatabases:Pool"] == null || root["BridgeDatabases:Pool"] is not JsonArray)
                root["BridgeDatabases:Pool"] = new JsonArray();
            // A missing pool, or one holding a non-array value, has been replaced with an empty
            // array before the duplicate checks.
            var pool = root["BridgeDatabases:Pool"]!.AsArray();

            // DbName matching ignores case, so "Sales" and "SALES" count as duplicates. Because
            // the backup already exists, both duplicate rejections still return its path and the
            // current pool count.
            if (pool.Any(it => it is JsonObject o &&
                string.Equals(o["DbName"]?.GetValue<string>(), entry.DbName, StringComparison.OrdinalIgnoreCase)))
            {
                return new AddResult(false, "Ya existe entry con DbName=" + entry.DbName, backupPath, pool.Count, stepsAudit);
            }

            // Ports are compared as exact integers against every object entry.
            if (pool.Any(it => it is JsonObject o && o["Port"]?.GetValue<int>() == entry.Port))
            {
                return new AddResult(false, $"Ya existe entry con Port={entry.Port} en el Pool", backupPath, pool.Count, stepsAudit);
            }

            // Taken before the new entry is added. The pool key is excluded from the hash, so the
            // add itself never changes it.
            var hashBefore = ComputeNonPoolHash(root);

            // DisplayName and Rfc are stored unchecked. IsDefault is stored as a JSON boolean
            // without looking at the other entries' flags.
            var newEntry = new JsonObject
            {
                ["EmpresaId"] = entry.EmpresaId,
                ["DisplayName"] = entry.DisplayName,
                ["Rfc"] = entry.Rfc,
                ["DbName"] = entry.DbName,
                ["DataSource"] = entry.DataSource,
                ["Port"] = entry.Port,
                ["IsDefault"] = entry.IsDefault
            };
            pool.Add(newEntry);
            stepsAudit.Add($"entry-added (total={pool.Count})");

            // 4) Escribir
            var newJson = root.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
            // The whole root is re-serialized with indentation, replacing the original formatting
            // of every section.
            File.WriteAllText(AppSettingsPath, newJson);
            stepsAudit.Add("written");

            // 5) Verify-before-rollback: re-leer y comparar el resto de las secciones.
            var verifyRaw = await File.ReadAllTextAsync(AppSettingsPath, Encoding.UTF8);
            var verifyRoot = JsonNode.Parse(verifyRaw)?.AsObject();
            if (verifyRoot == null)
            {
                return new AddResult(false,
                    "Verify falló: el archivo escrito no se pudo re-leer como objeto JSON.",
                    backupPath, 0, stepsAudit);
            }

            var hashAfter = ComputeNonPoolHash(verifyRoot);
            // Any difference in the other top-level properties between the in-memory root and the
            // re-read file triggers a copy of the backup over the settings file.
            if (hashBefore != hashAfter)
            {
                // Rollback: copiar backup sobre el archivo
                File.Copy(backupPath, AppSettingsPath, overwrite: true);
                return new AddResult(false,
                    "Verify-before-rollback falló: otras secciones del archivo cambiaron tras el write. Rollback ejecutado desde backup.",
                    backupPath, 0, stepsAudit);
            }

            // The count comes from the re-read file, not the in-memory array.
            var totalAfter = verifyRoot["BridgeDatabases:Pool"]?.AsArray().Count ?? 0;
            stepsAudit.Add($"verified:total={totalAfter}");
            _logger?.LogInformation(
                "BridgePoolStore: entry añadida — DbName={DbName}, Port={Port}, backup={Backup}",
                entry.DbName, entry.Port, backupPath);

            return new AddResult(
                Ok: true,
                Error: null,
                BackupPath: backupPath,
                TotalEntriesAfter: totalAfter,
                StepsAudit: stepsAudit);
        }
        catch (Exception ex)
        {
            // Exception failures return a null BackupPath and a count of 0, even when the backup
            // was already written.
            stepsAudit.Add($"exception:{ex.Message}");
            _logger?.LogError(ex, "BridgePoolStore.AddAsync falló para DbName={DbName}", entry.DbName);
            return new AddResult(false, ex.Message, null, 0, stepsAudit);
        }
    }

    /// <summary>
    /// Elimina un entry por DbName. Útil para revertir un agregado manual.
    /// </summary>
    public async Task<RemoveResult> RemoveAsync(string dbName)
    {
        var stepsAudit = new List<string>();
        try
        {
            // Same token rules as ValidateEntry's DbName check, applied before the mutex.
            if (string.IsNullOrWhiteSpace(dbName) || dbName.Length > MaxTokenLength || !AllowedToken.IsMatch(dbName))
                return new RemoveResult(false, $"dbName inválido: debe ser alfanumérico/underscore sin espacios (máximo {MaxTokenLength} caracteres)", null, 0, null, stepsAudit);

            using var mtx = await AcquireMutexAsync(30_000);
            stepsAudit.Add("mutex-acquired");

            if (!File.Exists(AppSettingsPath))
                return new RemoveResult(false, "No existe el archivo de configuración: " + AppSettingsPath, null, 0, null, stepsAudit);

            var raw = await File.ReadAllTextAsync(AppSettingsPath, Encoding.UTF8);
            var root = JsonNode.Parse(raw)?.AsObject();
            if (root == null)
                return new RemoveResult(false, "El archivo de configuración no contiene un objeto JSON válido.", null, 0, null, stepsAudit);

            Directory.CreateDirectory(BackupDirectory);
            var backupPath = Path.Combine(BackupDirectory, $"appsettings.bak-{DateTime.UtcNow:yyyyMMdd-HHmmss}-remove-{dbName}.json");
            File.WriteAllText(backupPath, raw, new UTF8Encoding(false));
            stepsAudit.Add("backup:" + Path.GetFileName(backupPath));

            // `as` yields null both when the key is missing and when it holds a non-array. Either
            // way the removal fails after the backup is written.
            var pool = root["BridgeDatabases:Pool"] as JsonArray;
            if (pool == null)
                return new RemoveResult(false, "No existe sección BridgeDatabases:Pool en el archivo de configuración", backupPath, 0, null, stepsAudit);

            JsonObject? found = null;
            int targetIdx = -1;
            // Stops at the first case-insensitive match, so any later entry with the same DbName
            // stays.
            for (int i = 0; i < pool.Count; i++)
            {
                if (pool[i] is JsonObject obj &&
                    string.Equals(obj["DbName"]?.GetValue<string>(), dbName, StringComparison.OrdinalIgnoreCase))
                {
                    found = obj;
                    targetIdx = i;
                    break;
                }
            }

            if (found == null || targetIdx < 0)
            {
                return new RemoveResult(false, "No existe entry con DbName='" + dbName + "'", backupPath, pool.Count, null, stepsAudit);
            }

            // Snapshots the entry before removal so it can be returned and its IsDefault checked
            // afterwards. Missing or mistyped fields follow the same defaults and throwing rules
            // as ListAsync.
            var removedEntry = new BridgePoolEntry(
                found["EmpresaId"]?.GetValue<string>() ?? "",
                found["DisplayName"]?.GetValue<string>() ?? "",
                found["Rfc"]?.GetValue<string>() ?? "",
                found["DbName"]?.GetValue<string>() ?? "",
                found["DataSource"]?.GetValue<string>() ?? "",
                found["Port"]?.GetValue<int>() ?? 0,
                bool.TryParse(found["IsDefault"]?.ToString(), out var isDefault) && isDefault);

            // Hashed before the pool changes so the re-read file can be compared against it.
            var hashBefore = ComputeNonPoolHash(root);

            pool.RemoveAt(targetIdx);
            stepsAudit.Add($"entry-removed (index={targetIdx}, total={pool.Count})");

            // Si el removido era el default, promover el primer entry restante a default
            if (removedEntry.IsDefault && pool.Count > 0 && pool[0] is JsonObject firstEntryObj)
            {
                // Given the pool [A (default), B, C], removing A leaves [B, C] and marks B as
                // default. Removing a non-default entry promotes nothing.
                firstEntryObj["IsDefault"] = true;
                stepsAudit.Add("default-promoted:" + firstEntryObj["DbName"]?.GetValue<string>());
            }

            var newJson = root.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
            File.WriteAllText(AppSettingsPath, newJson);
            stepsAudit.Add("written");

            // Verify
            var verifyRaw = await File.ReadAllTextAsync(AppSettingsPath, Encoding.UTF8);
            var verifyRoot = JsonNode.Parse(verifyRaw)?.AsObject();
            // Unlike the equivalent add path, an unparseable write here is rolled back from the
            // backup.
            if (verifyRoot == null)
            {
                File.Copy(backupPath, AppSettingsPath, overwrite: true);
                return new RemoveResult(false,
                    "Verify falló: el archivo escrito no se pudo re-leer como objeto JSON. Rollback ejecutado desde backup.",
                    backupPath, 0, removedEntry, stepsAudit);
            }

            var hashAfter = ComputeNonPoolHash(verifyRoot);
            if (hashBefore != hashAfter)
            {
                File.Copy(backupPath, AppSettingsPath, overwrite: true);
                return new RemoveResult(false,
                    "Verify-before-rollback falló: otras secciones del archivo cambiaron tras el write. Rollback ejecutado desde backup.",
                    backupPath, 0, removedEntry, stepsAudit);
            }

            // Counted from the re-read file, so it reflects what was actually persisted.
            var totalAfter = verifyRoot["BridgeDatabases:Pool"]?.AsArray().Count ?? 0;
            stepsAudit.Add($"verified:total={totalAfter}");
            _logger?.LogInformation(
                "BridgePoolStore: entry removido — DbName={DbName}, backup={Backup}",
                dbName, backupPath);

            return new RemoveResult(
                Ok: true,
                Error: null,
                BackupPath: backupPath,
                TotalEntriesAfter: totalAfter,
                RemovedEntry: removedEntry,
                StepsAudit: stepsAudit);
        }
        catch (Exception ex)
        {
            stepsAudit.Add($"exception:{ex.Message}");
            _logger?.LogError(ex, "BridgePoolStore.RemoveAsync falló para DbName={DbName}", dbName);
            return new RemoveResult(false, ex.Message, null, 0, null, stepsAudit);
        }
    }

    /// <summary>Valida el entry. Devuelve el mensaje de error, o null si es válido.</summary>
    private string? ValidateEntry(BridgePoolEntry e)
    {
        // Rules are checked in order and only the first failure is reported. An empty DbName with
        // port 80 yields only the DbName message.
        if (string.IsNullOrWhiteSpace(e.DbName) || e.DbName.Length > MaxTokenLength || !AllowedToken.IsMatch(e.DbName))
            return $"DbName inválido: debe ser alfanumérico/underscore sin espacios (máximo {MaxTokenLength} caracteres)";

        if (string.IsNullOrWhiteSpace(e.EmpresaId) || e.EmpresaId.Length > MaxTokenLength || !AllowedToken.IsMatch(e.EmpresaId))
            return "EmpresaId inválido: debe ser alfanumérico/underscore sin espacios";

        if (e.Port < MinPort || e.Port > MaxPort)
            return $"Port fuera de rango: debe estar entre {MinPort} y {MaxPort}";

        // DataSource only has to be non-blank; its format is not checked.
        if (string.IsNullOrWhiteSpace(e.DataSource))
            return "DataSource es requerido";

        return null;
    }

    /// <summary>Hash SHA-256 (hex) de todas las secciones del root excepto el Pool.</summary>
    private static string ComputeNonPoolHash(JsonObject root)
    {
        // Every top-level property except the pool is deep-cloned into a fresh object. Attaching
        // the original nodes would throw, since a JsonNode can belong to only one parent.
        var rest = new JsonObject();
        foreach (var kv in root)
        {
            // Properties with a JSON null value are skipped, so a null section and an absent one
            // hash the same.
            if (!string.Equals(kv.Key, "BridgeDatabases:Pool", StringComparison.Ordinal) && kv.Value != null)
                rest[kv.Key] = kv.Value.DeepClone();
        }
        // Compact output in the root's property order, so reordering or reformatting values in
        // other sections changes the hash.
        var json = rest.ToJsonString();
        using var sha = SHA256.Create();
        // Returns 64 uppercase hexadecimal characters, compared with ordinary string equality by
        // the callers.
        return Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(json)));
    }

    /// <summary>
    /// Adquiere un mutex con nombre compartido entre procesos. Si sigue ocupado tras
    /// el timeout, lanza TimeoutException — el caller lo loggea.
    /// </summary>
    private Task<IDisposable> AcquireMutexAsync(int timeoutMs)
    {
        // The mutex belongs to the thread that took it, and the caller awaits file I/O while it
        // holds it, so one dedicated thread takes it, keeps it until the returned handle is
        // disposed, and then releases it itself. The async caller is not blocked while it waits.
        var acquired = new TaskCompletionSource<IDisposable>(TaskCreationOptions.RunContinuationsAsynchronously);
        var release = new ManualResetEventSlim(false);
        new Thread(() =>
        {
            // Every process that opens a mutex with this same name contends for the same lock.
            var mutex = new Mutex(false, "EnlaceComercialPro.BridgePoolStore");
            try
            {
                // All callers pass 30,000 ms, so a held lock makes them fail after thirty seconds.
                if (!mutex.WaitOne(timeoutMs))
                {
                    // Disposed before failing because no handle will be returned to own it.
                    mutex.Dispose();
                    acquired.SetException(new TimeoutException($"BridgePoolStore mutex timeout tras {timeoutMs}ms"));
                    return;
                }
            }
            catch (AbandonedMutexException)
            {
                // El dueño anterior terminó sin liberarlo: el mutex queda adquirido.
            }
            catch (Exception ex)
            {
                mutex.Dispose();
                acquired.SetException(ex);
                return;
            }
            // When AbandonedMutexException was caught, the wait still succeeded, so control
            // reaches here holding the mutex.
            using (new MutexHandle(mutex))
            {
                acquired.SetResult(new ReleaseSignal(release));
                release.Wait();
            }
        }) { IsBackground = true }.Start();
        return acquired.Task;
    }

    /// <summary>Tells the thread holding the mutex to release it. A second Dispose does nothing.</summary>
    private sealed class ReleaseSignal : IDisposable
    {
        private ManualResetEventSlim? _e;
        public ReleaseSignal(ManualResetEventSlim e) => _e = e;
        public void Dispose()
        {
            _e?.Set();
            _e = null;
        }
    }

    /// <summary>
    /// IsDefault defaults to false; DisplayName and Rfc are carried through without validation.
    /// </summary>
    public sealed record BridgePoolEntry(
        string EmpresaId,
        string DisplayName,
        string Rfc,
        string DbName,
        string DataSource,
        int Port,
        bool IsDefault = false);

    /// <summary>
    /// TotalEntriesAfter is 0 on most failures. Duplicate rejections report the pool count at the
    /// time of the check.
    /// </summary>
    public sealed record AddResult(
        bool Ok,
        string? Error,
        string? BackupPath,
        int TotalEntriesAfter,
        List<string> StepsAudit);

    /// <summary>
    /// RemovedEntry is set only once the target was found, including the two rollback paths.
    /// </summary>
    public sealed record RemoveResult(
        bool Ok,
        string? Error,
        string? BackupPath,
        int TotalEntriesAfter,
        BridgePoolEntry? RemovedEntry,
        List<string> StepsAudit);

    /// <summary>
    /// Handle del mutex. Al liberarse, suelta y cierra el mutex.
    /// </summary>
    private sealed class MutexHandle : IDisposable
    {
        /// <summary>
        /// Set to null on Dispose, so a second Dispose does nothing.
        /// </summary>
        private Mutex? _mutex;
        public MutexHandle(Mutex mutex) => _mutex = mutex;
        public void Dispose()
        {
            // Release is attempted first, on the thread that took the mutex; a throw here is
            // swallowed so the handle is still closed below.
            try { _mutex?.ReleaseMutex(); }
            catch
            {
                // Best-effort.
            }
            _mutex?.Dispose();
            _mutex = null;
        }
    }
}
