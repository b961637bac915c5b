/*
 * Keeps a list of company entries in a "BridgePool" array inside a shared persistent JSON settings
 * file, and lets callers list, add or remove entries. Each public method holds a named system-wide
 * mutex from AcquireMutexAsync while it reads or writes the file, so callers using the same mutex
 * name never touch it at the same time. Add and remove follow one sequence: validate the input,
 * read the file, write a timestamped backup, change only the array, write a temp file and move it
 * over the original, then reread it and compare a SHA-256 fingerprint of every other top-level
 * property, copying the backup back on a mismatch. Failures come back as result objects or an
 * empty list rather than as exceptions, and each write call returns a step log of how far it got.
 */
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

public class BridgePoolStore
{
    /// <summary>
    /// One pool entry; the property names match the JSON keys that AddAsync writes and that
    /// ListAsync and RemoveAsync read back.
    /// </summary>
    public sealed record BridgePoolEntry(
        string EmpresaId,
        string DisplayName,
        string Rfc,
        string DbName,
        string DataSource,
        int Port,
        bool IsDefault = false
    );

    /// <summary>
    /// Ok is true only after the reread check passes. BackupPath is null when the call fails before
    /// the backup step, including on any exception. TotalEntriesAfter is the reread count on
    /// success, the current array count on a duplicate rejection, and 0 otherwise.
    /// </summary>
    public sealed record AddResult(
        bool Ok,
        string? Error,
        string? BackupPath,
        int TotalEntriesAfter,
        List<string> StepsAudit
    );

    /// <summary>
    /// RemovedEntry is filled as soon as the target is found, so it is also set when removal is
    /// refused for a default entry or rolled back.
    /// </summary>
    public sealed record RemoveResult(
        bool Ok,
        string? Error,
        string? BackupPath,
        int TotalEntriesAfter,
        BridgePoolEntry? RemovedEntry,
        List<string> StepsAudit
    );

    /// <summary>
    /// Every call on the logger uses ?., so a null logger only skips logging.
    /// </summary>
    private readonly ILogger<BridgePoolStore> _logger;

    /// <summary>
    /// BridgePool is one top-level property of this file; every other property must come through
    /// add and remove unchanged.
    /// </summary>
    private const string PERSISTENT_PATH = @"C:\ProgramData\EnlaceComercialPro_Data\config\appsettings.Persistent.json";
    /// <summary>
    /// Created on demand. Each add or remove that gets past parsing leaves one backup here, named
    /// by UTC second, operation and DbName; DbName has already passed _idRegex, so it cannot add
    /// path separators.
    /// </summary>
    private const string BACKUP_DIR = @"C:\ProgramData\EnlaceComercialPro_Data\.BridgePool_backups";
    /// <summary>
    /// The Global\ prefix makes the Windows mutex visible across sessions, so any process that
    /// opens this name shares the same lock.
    /// </summary>
    private const string MUTEX_NAME = @"Global\ECP_PersistentJson_BridgePool_1309";

    /// <summary>Max length permitido para DbName/EmpresaId. Hard cap, NO env-derivable. Evita abuse de DB names gigantes.</summary>
    private const int MAX_ID_LEN = 64;

    /// <summary>Range de puertos aceptado para pool multi-empresa.</summary>
    private const int MIN_PORT = 1024;
    /// <summary>
    /// Validate checks the port inclusively against MIN_PORT and MAX_PORT: 1024 and 65535 pass,
    /// 1023 and 0 fail.
    /// </summary>
    private const int MAX_PORT = 65535;

    /// <summary>
    /// Regex identificador: A-Z, a-z, 0-9, guion, guion bajo, punto.
    /// </summary>
    private static readonly Regex _idRegex = new(@"^[A-Za-z0-9._\-]+$", RegexOptions.Compiled);

    public BridgePoolStore(ILogger<BridgePoolStore> logger) => _logger = logger;

    /// <summary>
    /// Lista las entries del pool BridgePool. Si Persistent.json no existe o no tiene BridgePool,
    /// devuelve lista vacia.
    /// </summary>
    public async Task<IReadOnlyList<BridgePoolEntry>> ListAsync()
    {
        // Everything, including a mutex timeout, falls into the outer catch, so a failure returns
        // an empty list that looks the same as an empty pool.
        try
        {
            // Readers wait at most 5 seconds, writers 10.
            using var lockHolder = await AcquireMutexAsync(5000);

            if (!File.Exists(PERSISTENT_PATH)) return Array.Empty<BridgePoolEntry>();
            var text = await File.ReadAllTextAsync(PERSISTENT_PATH, Encoding.UTF8);
            // If the text is the JSON literal null, Parse returns null and the result is an empty
            // list; a root that is not an object makes AsObject throw, which is caught below.
            var root = JsonNode.Parse(text)?.AsObject();
            // A BridgePool value that is present but not an array makes AsArray throw, and the
            // whole list comes back empty.
            var arr = root?["BridgePool"]?.AsArray();
            if (arr is null) return Array.Empty<BridgePoolEntry>();

            var result = new List<BridgePoolEntry>();
            foreach (var node in arr)
            {
                // Array elements that are not objects are skipped without a warning.
                if (node is JsonObject o)
                {
                    // The per-entry catch drops only the bad entry. For example, Port stored as
                    // the string "1433" makes GetValue<int> throw, and the other entries are still
                    // returned. Missing string fields become "", a missing Port becomes 0, and an
                    // IsDefault that does not parse as a bool counts as false.
                    try
                    {
                        result.Add(new BridgePoolEntry(
                            EmpresaId: o["EmpresaId"]?.GetValue<string>() ?? "",
                            DisplayName: o["DisplayName"]?.GetValue<string>() ?? "",
                            Rfc: o["Rfc"]?.GetValue<string>() ?? "",
                            DbName: o["DbName"]?.GetValue<string>() ?? "",
                            DataSource: o["DataSource"]?.GetValue<string>() ?? "",
                            Port: o["Port"]?.GetValue<int>() ?? 0,
                            IsDefault: bool.TryParse(o["IsDefault"]?.ToString(), out var d) && d));
                    }
                    catch (Exception exEntry)
                    {
                        _logger?.LogWarning(exEntry, "[BridgePoolStore] Entry malformada en BridgePool[], skip");
                    }
                }
            }
            return result;
        }
        catch (Exception ex)
        {
            _logger?.LogError(ex, "[BridgePoolStore] ListAsync fallo");
            return Array.Empty<BridgePoolEntry>();
        }
    }

    /// <summary>
    /// Agrega una entry al BridgePool[] en Persistent.json con backup+verify atomico.
    /// Validaciones:
    /// (1) DbName y EmpresaId regex identificador (^[A-Za-z0-9._-]+$, max 64).
    /// (2) Port in [1024, 65535].
    /// (3) No debe haber otra entry con el mismo DbName (case-insensitive — SQL Server collation CI).
    /// (4) No debe haber otra entry con el mismo Port (cada empresa pool tiene puerto unico).
    /// Devuelve AddResult con backup files (.json copias antes de escribir) para auditoria LOPDP.
    /// </summary>
    public async Task<AddResult> AddAsync(BridgePoolEntry entry)
    {
        var steps = new List<string>();
        try
        {
            // Validation runs before the mutex is taken, so bad input never waits for the lock or
            // touches the file; steps is still empty.
            var validationError = Validate(entry);
            if (validationError != null)
                return new AddResult(false, validationError, null, 0, steps);

            // A timeout throws TimeoutException, which the catch at the end turns into Ok=false
            // with that message.
            using var lockHolder = await AcquireMutexAsync(10000);
            steps.Add("MUTEX acquired");

            // Add never creates the settings file; it must already exist.
            if (!File.Exists(PERSISTENT_PATH))
                return new AddResult(false, $"Persistent.json no existe en {PERSISTENT_PATH}", null, 0, steps);

            var preText = await File.ReadAllTextAsync(PERSISTENT_PATH, Encoding.UTF8);
            var root = JsonNode.Parse(preText)?.AsObject();
            if (root is null)
                return new AddResult(false, "Persistent.json no parsea como JsonObject", null, 0, steps);

            // BACKUP
            Directory.CreateDirectory(BACKUP_DIR);
            var backupPath = Path.Combine(BACKUP_DIR, $"Persistent_{DateTime.UtcNow:yyyyMMddHHmmss}_pre_add_{entry.DbName}.json");
            // The backup is the exact pre-change text, written as UTF-8 without a BOM.
            File.WriteAllText(backupPath, preText, new UTF8Encoding(false));
            steps.Add($"BACKUP -> {Path.GetFileName(backupPath)}");

            // MUTATE: ensure BridgePool array exists, then check duplicates, then append
            if (root["BridgePool"] is null || root["BridgePool"] is not JsonArray)
                root["BridgePool"] = new JsonArray();
            // A missing or non-array BridgePool is replaced by an empty array. The fingerprint
            // ignores BridgePool, so a discarded non-array value is not flagged; only the backup
            // keeps it.
            var arr = root["BridgePool"]!.AsArray();

            // The comparison is case-insensitive, so "Ventas" and "VENTAS" collide. This check and
            // the port check run after the backup, so a rejected add still leaves a backup file
            // and returns its path. An existing DbName that is not a string throws here and fails
            // the whole add.
            var dupName = arr.Any(it => it is JsonObject o
                && string.Equals(o["DbName"]?.GetValue<string>(), entry.DbName, StringComparison.OrdinalIgnoreCase));
            if (dupName)
                return new AddResult(false, $"Ya existe entry con DbName={entry.DbName}", backupPath, arr.Count, steps);

            // Entries without a Port count as 0 and never collide, because Validate already
            // requires at least 1024.
            var dupPort = arr.Any(it => it is JsonObject o
                && (o["Port"]?.GetValue<int>() ?? 0) == entry.Port);
            if (dupPort)
                return new AddResult(false, $"Port {entry.Port} ya asignado a otra empresa del pool", backupPath, arr.Count, steps);

            // Taken before the append; appending changes only BridgePool, so the post-write
            // fingerprint should match.
            var preWriteFingerprint = ComputeNonBridgePoolFingerprint(root);

            var newNode = new JsonObject
            {
                ["EmpresaId"] = entry.EmpresaId,
                ["DisplayName"] = entry.DisplayName,
                ["Rfc"] = entry.Rfc,
                ["DbName"] = entry.DbName,
                ["DataSource"] = entry.DataSource,
                ["Port"] = entry.Port,
                ["IsDefault"] = entry.IsDefault,
            };
            arr.Add(newNode);
            steps.Add($"ENTRY ADDED to array (new count={arr.Count})");

            // ATOMIC WRITE
            var newText = root.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
            // The temp file sits next to the target, so Move with overwrite is a rename in the
            // same directory, and readers see the old or the new file, never a half-written one.
            var tmp = PERSISTENT_PATH + ".tmp";
            File.WriteAllText(tmp, newText, new UTF8Encoding(false));
            File.Move(tmp, PERSISTENT_PATH, overwrite: true);
            steps.Add("ATOMIC WRITE complete (tmp + Move)");

            // VERIFY POST-WRITE: parseable + non-BridgePool fingerprint identical
            var postText = await File.ReadAllTextAsync(PERSISTENT_PATH, Encoding.UTF8);
            var postRoot = JsonNode.Parse(postText)?.AsObject();
            // A parse failure here reports the backup path and a total of 0 and leaves the written
            // file as is.
            if (postRoot is null)
                return new AddResult(false, "Post-write: Persistent.json no parsea (CORRUPTED?)", backupPath, 0, steps);

            // The fingerprint is computed on compact serialization, so rewriting the file indented
            // does not change it; only a change in another property's content or order does.
            var postFingerprint = ComputeNonBridgePoolFingerprint(postRoot);
            if (preWriteFingerprint != postFingerprint)
            {
                // Rollback via copy backup
                File.Copy(backupPath, PERSISTENT_PATH, overwrite: true);
                // Reached only after the backup has been copied back over the settings file.
                return new AddResult(false,
                    "VERIFY POST-WRITE FALLO: fingerprint non-BridgePool cambio (otros campos mutaron). Rollback aplicado.",
                    backupPath, 0, steps);
            }

            // count entries
            var postArr = postRoot["BridgePool"]?.AsArray();
            // The count comes from the reread file, not from the in-memory array.
            var totalEntries = postArr?.Count ?? 0;
            steps.Add($"VERIFY OK fingerprint match, BridgePool count={totalEntries}");

            _logger?.LogInformation("[BridgePoolStore] Empresa {DbName} agregada al pool (port {Port}). Backup: {Bk}",
                entry.DbName, entry.Port, backupPath);

            return new AddResult(true, null, backupPath, totalEntries, steps);
        }
        catch (Exception ex)
        {
            // BackupPath is reported as null here even if a backup was already written; steps
            // shows which stages completed.
            steps.Add($"EXCEPTION: {ex.Message}");
            _logger?.LogError(ex, "[BridgePoolStore] AddAsync fallo para {DbName}", entry.DbName);
            return new AddResult(false, ex.Message, null, 0, steps);
        }
    }

    /// <summary>
    /// Quita una entry del BridgePool[] por DbName (case-insensitive). Resguardos:
    /// (1) DbName regex+length validado (path traversal / injection guard).
    /// (2) Bloquea si el target tiene IsDefault=true — el pool DEBE conservar al menos 1 default.
    ///     Para cambiar el default primero editar otra entry a IsDefault=true manualmente, luego quitar.
    /// (3) Backup pre-write exacto (no colisiona con AddAsync porque file naming difiere).
    /// (4) VERIFY POST-WRITE: fingerprint del snapshot SIN BridgePool debe ser identico pre/post.
    /// (5) Devuelve la entry removida para auditoria LOPDP + trazabilidad.
    /// </summary>
    public async Task<RemoveResult> RemoveAsync(string dbName)
    {
        var steps = new List<string>();
        try
        {
            // Applies the same DbName rules as Validate before the mutex is taken; null, blank,
            // over 64 characters or any character outside the regex fails.
            if (string.IsNullOrWhiteSpace(dbName) || dbName.Length > MAX_ID_LEN || !_idRegex.IsMatch(dbName))
                return new RemoveResult(false, $"DbName invalido (regex ^[A-Za-z0-9._-]+$ max {MAX_ID_LEN})", null, 0, null, steps);

            using var lockHolder = await AcquireMutexAsync(10000);
            steps.Add("MUTEX acquired");

            if (!File.Exists(PERSISTENT_PATH))
                return new RemoveResult(false, $"Persistent.json no existe en {PERSISTENT_PATH}", null, 0, null, steps);

            var preText = await File.ReadAllTextAsync(PERSISTENT_PATH, Encoding.UTF8);
            var root = JsonNode.Parse(preText)?.AsObject();
            if (root is null)
                return new RemoveResult(false, "Persistent.json no parsea como JsonObject", null, 0, null, steps);

            // BACKUP
            Directory.CreateDirectory(BACKUP_DIR);
            // The "pre_remove" part keeps these names apart from add backups taken in the same
            // second.
            var backupPath = Path.Combine(BACKUP_DIR, $"Persistent_{DateTime.UtcNow:yyyyMMddHHmmss}_pre_remove_{dbName}.json");
            File.WriteAllText(backupPath, preText, new UTF8Encoding(false));
            steps.Add($"BACKUP -> {Path.GetFileName(backupPath)}");

            // Locate BridgePool array
            var arr = root["BridgePool"] as JsonArray;
            // Unlike AddAsync, a missing or non-array BridgePool is not created; the call fails
            // with the backup already written.
            if (arr is null)
                return new RemoveResult(false, "BridgePool array no existe en Persistent.json", backupPath, 0, null, steps);

            // Find entry by DbName case-insensitive
            JsonObject? targetNode = null;
            int targetIdx = -1;
            // Stops at the first case-insensitive match, so if the file holds duplicate DbNames
            // only the first is removed.
            for (int i = 0; i < arr.Count; i++)
            {
                // A non-string DbName in any earlier entry makes GetValue throw, which fails the
                // whole remove.
                if (arr[i] is JsonObject o
                    && string.Equals(o["DbName"]?.GetValue<string>(), dbName, StringComparison.OrdinalIgnoreCase))
                {
                    targetNode = o;
                    targetIdx = i;
                    break;
                }
            }

            if (targetNode is null || targetIdx < 0)
                return new RemoveResult(false, $"DbName '{dbName}' no esta en el pool", backupPath, arr.Count, null, steps);

            // Build entry snapshot para devolver al caller (auditoria)
            var removed = new BridgePoolEntry(
                EmpresaId: targetNode["EmpresaId"]?.GetValue<string>() ?? "",
                DisplayName: targetNode["DisplayName"]?.GetValue<string>() ?? "",
                Rfc: targetNode["Rfc"]?.GetValue<string>() ?? "",
                DbName: targetNode["DbName"]?.GetValue<string>() ?? "",
                DataSource: targetNode["DataSource"]?.GetValue<string>() ?? "",
                Port: targetNode["Port"]?.GetValue<int>() ?? 0,
                IsDefault: bool.TryParse(targetNode["IsDefault"]?.ToString(), out var d) && d);

            // The refusal happens after the backup, so it still leaves a backup file, and
            // RemovedEntry shows which entry was protected. IsDefault is parsed as in ListAsync,
            // so a value that does not parse as a bool counts as false and does not block removal.
            if (removed.IsDefault)
                return new RemoveResult(false,
                    $"'{dbName}' es la empresa POR DEFECTO del pool y NO puede quitarse. Cambia IsDefault a otra empresa primero (edicion manual de Persistent.json).",
                    backupPath, arr.Count, removed, steps);

            // Fingerprint taken before the array changes, for comparison after the write.
            var preFp = ComputeNonBridgePoolFingerprint(root);
            // targetIdx is still valid because nothing changes the array between the search loop
            // and this call.
            arr.RemoveAt(targetIdx);
            steps.Add($"ENTRY REMOVED (idx={targetIdx}, new count={arr.Count})");

            // ATOMIC WRITE
            var newText = root.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
            // Same temp-file-then-move write as in AddAsync.
            var tmp = PERSISTENT_PATH + ".tmp";
            File.WriteAllText(tmp, newText, new UTF8Encoding(false));
            File.Move(tmp, PERSISTENT_PATH, overwrite: true);
            steps.Add("ATOMIC WRITE complete (tmp + Move)");

            // VERIFY POST-WRITE
            var postText = await File.ReadAllTextAsync(PERSISTENT_PATH, Encoding.UTF8);
            var postRoot = JsonNode.Parse(postText)?.AsObject();
            // Unlike AddAsync, a parse failure here restores the backup before returning.
            if (postRoot is null)
            {
                File.Copy(backupPath, PERSISTENT_PATH, overwrite: true);
                return new RemoveResult(false, "Post-write: Persistent.json no parsea (CORRUPTED). Rollback aplicado.",
                    backupPath, 0, removed, steps);
            }

            var postFp = ComputeNonBridgePoolFingerprint(postRoot);
            // A mismatch means some property other than BridgePool changed in the round trip, so
            // the backup is restored.
            if (preFp != postFp)
            {
                File.Copy(backupPath, PERSISTENT_PATH, overwrite: true);
                return new RemoveResult(false,
                    "VERIFY FAIL: fingerprint non-BridgePool cambio (otros campos mutaron). Rollback aplicado.",
                    backupPath, 0, removed, steps);
            }

            var postArr = postRoot["BridgePool"]?.AsArray();
            // The count comes from the reread file.
            var totalEntries = postArr?.Count ?? 0;
            steps.Add($"VERIFY OK fingerprint match, BridgePool count={totalEntries}");

            _logger?.LogInformation("[BridgePoolStore] Empresa {DbName} quitada del pool. Backup: {Bk}", dbName, backupPath);
            return new RemoveResult(true, null, backupPath, totalEntries, removed, steps);
        }
        catch (Exception ex)
        {
            // As in AddAsync, the exception result carries no backup path or removed entry, even
            // if both existed.
            steps.Add($"EXCEPTION: {ex.Message}");
            _logger?.LogError(ex, "[BridgePoolStore] RemoveAsync fallo para {DbName}", dbName);
            return new RemoveResult(false, ex.Message, null, 0, null, steps);
        }
    }

    /// <summary>Valida entry pre-add. Devuelve string error o null si OK.</summary>
    private string? Validate(BridgePoolEntry e)
    {
        // Checks run in order and the first failure's message is returned. For example, "a/b"
        // fails the regex, and a 65-character name fails the length check. DisplayName and Rfc are
        // not checked and may be empty.
        if (string.IsNullOrWhiteSpace(e.DbName) || e.DbName.Length > MAX_ID_LEN || !_idRegex.IsMatch(e.DbName))
            return $"DbName invalido (debe matchear ^[A-Za-z0-9._-]+$ max {MAX_ID_LEN} chars)";
        if (string.IsNullOrWhiteSpace(e.EmpresaId) || e.EmpresaId.Length > MAX_ID_LEN || !_idRegex.IsMatch(e.EmpresaId))
            return "EmpresaId invalido";
        // The relational pattern rejects ports below 1024 or above 65535.
        if (e.Port is < MIN_PORT or > MAX_PORT)
            return $"Port fuera de rango [{MIN_PORT}-{MAX_PORT}]";
        // DataSource is only required to be non-blank; its format is not checked.
        if (string.IsNullOrWhiteSpace(e.DataSource))
            return "DataSource vacio";
        return null;
    }

    /// <summary>
    /// Construye un snapshot SIN la propiedad "BridgePool" del root y devuelve el SHA256 hex.
    /// Sirve para verificar que AddAsync/RemoveAsync solo tocaron BridgePool, no rompieron otros campos del JSON.
    /// Trick: copiar cada propiedad salvo "BridgePool" con DeepClone, serializar.
    /// </summary>
    private static string ComputeNonBridgePoolFingerprint(JsonObject root)
    {
        // Properties are copied in the root's order, so reordering top-level keys changes the
        // hash. Values that are JSON null are left out, so a null property and an absent one hash
        // the same.
        var clone = new JsonObject();
        foreach (var kvp in root)
        {
            // The key match is case-sensitive, so a property named "bridgepool" is included in the
            // hash.
            if (string.Equals(kvp.Key, "BridgePool", StringComparison.Ordinal)) continue;
            if (kvp.Value is not null) clone[kvp.Key] = kvp.Value.DeepClone();
        }
        var text = clone.ToJsonString();
        using var sha = SHA256.Create();
        var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(text));
        // Returns 64 uppercase hex characters for the 32-byte SHA-256 hash.
        return Convert.ToHexString(hash);
    }

    /// <summary>
    /// Returns a handle that callers keep in a using block; disposing it wakes the owner thread,
    /// which then releases and disposes the mutex. A timeout or other failure on that thread
    /// reaches the caller as an exception from the awaited task.
    /// </summary>
    private async Task<IDisposable> AcquireMutexAsync(int timeoutMs)
    {
        // The mutex belongs to the thread that took it, so one dedicated thread takes it, holds it
        // until the returned handle is disposed, and then releases it itself.
        var acquired = new TaskCompletionSource<IDisposable>(TaskCreationOptions.RunContinuationsAsynchronously);
        // Set by ReleaseSignal.Dispose; the owner thread blocks on it while it holds the mutex.
        var releaseSignal = new ManualResetEventSlim(false);
        // A background thread, so a held lock does not keep the process alive on exit.
        var owner = new Thread(() =>
        {
            try
            {
                var mtx = new Mutex(initiallyOwned: false, name: MUTEX_NAME);
                // timeoutMs is in milliseconds; on a timeout the handle is disposed before the
                // exception is thrown.
                if (!mtx.WaitOne(timeoutMs))
                {
                    mtx.Dispose();
                    throw new TimeoutException($"No pude adquirir mutex {MUTEX_NAME} tras {timeoutMs}ms");
                }
                // MutexRelease makes the ReleaseMutex call run on this same owning thread once the
                // wait below returns.
                using (new MutexRelease(mtx))
                {
                    // The result is set before blocking. RunContinuationsAsynchronously keeps the
                    // awaiting caller from continuing on this thread, so the thread can reach
                    // Wait.
                    acquired.SetResult(new ReleaseSignal(releaseSignal));
                    releaseSignal.Wait();
                }
            }
            catch (Exception ex)
            {
                // TrySetException does nothing if SetResult has already run.
                acquired.TrySetException(ex);
            }
        }) { IsBackground = true };
        owner.Start();
        return await acquired.Task;
    }

    /// <summary>
    /// Releases and then disposes the mutex, ignoring release errors; clearing _m makes a second
    /// Dispose do nothing.
    /// </summary>
    private sealed class MutexRelease : IDisposable
    {
        private Mutex? _m;
        public MutexRelease(Mutex m) { _m = m; }
        public void Dispose()
        {
            try { _m?.ReleaseMutex(); } catch { }
            _m?.Dispose();
            _m = null;
        }
    }

    /// <summary>Tells the thread holding the mutex to release it. A second Dispose does nothing.</summary>
    private sealed class ReleaseSignal : IDisposable
    {
        private ManualResetEventSlim? _e;
        public ReleaseSignal(ManualResetEventSlim e) { _e = e; }
        public void Dispose()
        {
            // Wakes the owner thread, which then leaves its using block and releases the mutex.
            _e?.Set();
            _e = null;
        }
    }
}
