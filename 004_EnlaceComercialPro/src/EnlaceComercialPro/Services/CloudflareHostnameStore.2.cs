using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services;

/// <summary>
/// IO seguro para el array <c>CloudflareTunnel.Hostnames</c> de
/// <c>appsettings.Persistent.json</c>. Agrega:
///
/// <list type="bullet">
///   <item><description>Backup con retention (10 most-recent).</description></item>
///   <item><description>Write bajo lock exclusivo del archivo, con validacion y rollback desde el backup.</description></item>
///   <item><description>Sanitizacion de entrada (trim, lowercase, dedup, regex pattern).</description></item>
///   <item><description>Cross-process mutex named (evita corrupcion por write simultaneo del Updater.exe).</description></item>
///   <item><description>Retorna estructura con resultado + ruta de backup para audit.</description></item>
/// </list>
///
/// Backups viven en la subcarpeta <c>backups</c> con sufijo timestamp + random hex.
/// </summary>
[System.Reflection.Obfuscation(Feature = "rename", ApplyToMembers = true)]
public class CloudflareHostnameStore
{
    private readonly ILogger<CloudflareHostnameStore> _logger;
    /// <summary>
    /// The Global\ prefix puts the name in the machine-wide namespace, so processes in other
    /// sessions share this lock.
    /// </summary>
    private const string CROSS_PROCESS_MUTEX_NAME = @"Global\ECP_PersistentJson_CloudflareHostnames";
    private const int MAX_BACKUPS_RETAINED = 10;
    private const int CROSS_PROCESS_LOCK_TIMEOUT_MS = 8000;
    /// <summary>
    /// Static, so writes from every instance in this process are serialized; the named mutex covers
    /// other processes.
    /// </summary>
    private static readonly object _writeMutex = new object();

    public CloudflareHostnameStore(ILogger<CloudflareHostnameStore> logger)
    {
        _logger = logger;
    }

    /// <summary>Path al Persistent.json. Produccion: %ProgramData%\EnlaceComercialPro_Data\config\appsettings.Persistent.json</summary>
    private static string GetConfigPath() => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "EnlaceComercialPro_Data", "config", "appsettings.Persistent.json");

    private static string GetBackupsDir()
    {
        var dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                "EnlaceComercialPro_Data", "config", "backups");
        if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
        return dir;
    }

    /// <summary>Lee el array actual. Devuelve lista vacia si no existe o el JSON esta corrupto.</summary>
    public List<string> ReadHostnames()
    {
        var path = GetConfigPath();
        var list = new List<string>();
        if (!File.Exists(path)) return list;

        try
        {
            var json = File.ReadAllText(path, Encoding.UTF8);
            var doc = JsonNode.Parse(json)?.AsObject();
            var arr = doc?["CloudflareTunnel"]?["Hostnames"]?.AsArray();
            if (arr == null) return list;
            foreach (var n in arr)
            {
                // A non-string element throws here. The catch keeps the entries already added, so
                // the result can be partial.
                var v = n?.GetValue<string>();
                if (!string.IsNullOrWhiteSpace(v)) list.Add(v.Trim());
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning("[CFHostStore] Read failed: {Msg}", ex.Message);
        }
        return list;
    }

    /// <summary>
    /// Escribe el array con lock exclusivo + mutex cross-process + backup con purga.
    /// Devuelve el resultado con la lista final + path del backup.
    /// </summary>
    public WriteResult WriteHostnames(IEnumerable<string> hostnames, string actorUser)
    {
        // Sanitize entrada
        var raw = hostnames?.ToList() ?? new List<string>();
        var sanitized = SanitizeAndValidate(raw, out var rejected);
        // Fails only when every non-blank input was rejected. Empty input passes and writes an
        // empty array. All-blank input such as ["", " "] fails with an empty Rejected list,
        // because blanks are dropped, not rejected.
        if (sanitized.Count == 0 && raw.Count > 0)
        {
            return new WriteResult
            {
                Ok = false,
                Error = $"Todos los {raw.Count} hostnames son invalidos.",
                Rejected = rejected
            };
        }

        var path = GetConfigPath();
        if (!File.Exists(path))
        {
            return new WriteResult { Ok = false, Error = "Persistent.json no existe en " + path };
        }

        // Lock in-process (requests concurrentes del admin)
        lock (_writeMutex)
        {
            // Lock cross-process (Updater.exe o segundo Worker del mismo usuario)
            using var crossProcLock = new Mutex(initiallyOwned: false, name: CROSS_PROCESS_MUTEX_NAME, out var _);
            var gotLock = false;
            try
            {
                // AbandonedMutexException means the previous owner exited without releasing;
                // ownership still passes to this thread.
                try { gotLock = crossProcLock.WaitOne(CROSS_PROCESS_LOCK_TIMEOUT_MS); }
                catch (AbandonedMutexException) { gotLock = true; /* fine, poseemos */ }

                if (!gotLock)
                {
                    _logger.LogError("[CFHostStore] Mutex cross-process no adquirido tras {Timeout}ms — abortando write.", CROSS_PROCESS_LOCK_TIMEOUT_MS);
                    return new WriteResult { Ok = false, Error = "Otro proceso esta escribiendo Persistent.json. Reintenta en unos segundos." };
                }

                return DoAtomicWrite(path, sanitized, rejected, actorUser);
            }
            finally
            {
                if (gotLock)
                {
                    // ReleaseMutex must run on the acquiring thread. The finally runs on it
                    // because everything inside the lock is synchronous.
                    try { crossProcLock.ReleaseMutex(); } catch { }
                }
            }
        }
    }

    private WriteResult DoAtomicWrite(string path, List<string> sanitized, List<string> rejected, string actorUser)
    {
        // El archivo se abre una sola vez con lock exclusivo: se copia al backup, se lee,
        // se modifica y se reescribe con el mismo handle. Ante IOException (archivo en uso)
        // se reintenta hasta 3 veces con espera creciente (200/400ms).
        // El backup contiene SIEMPRE el contenido ORIGINAL antes del save.
        var attemptedBackupName = "";
        var truncated = false;
        Exception lastIoErr = null;
        for (int attempt = 1; attempt <= 3; attempt++)
        {
            try
            {
                truncated = false;
                string timestamp = DateTime.UtcNow.ToString("yyyyMMdd_HHmmssfff");
                string random6 = Guid.NewGuid().ToString("N").Substring(0, 6);
                // Millisecond timestamp plus six hex characters gives
                // Persistent_<yyyyMMdd_HHmmssfff>_<6 hex>_cfhostnames.json, the shape the purge
                // pattern matches.
                attemptedBackupName = Path.Combine(GetBackupsDir(), $"Persistent_{timestamp}_{random6}_cfhostnames.json");

                string originalContent;
                // FileShare.None makes any other open of the file fail with IOException while this
                // handle lives. That, and a name collision under CreateNew, are what the retry
                // catch handles.
                using (var stream = new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    // 1) Backup del ORIGINAL antes de modificar.
                    using (var backupWriter = new FileStream(attemptedBackupName, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                    {
                        // Copies the raw bytes from position 0, so the backup matches the original
                        // byte for byte, including any BOM.
                        stream.CopyTo(backupWriter);
                    }

                    // 2) Re-leer desde la posicion 0 con el mismo handle.
                    stream.Position = 0;
                    using (var reader = new StreamReader(stream, Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: -1, leaveOpen: true))
                        originalContent = reader.ReadToEnd();

                    // Parse + replace shallow del subtree.
                    var doc = JsonNode.Parse(originalContent)?.AsObject() ?? new JsonObject();
                    // A JSON null root becomes an empty object, while invalid JSON or a non-object
                    // root throws before any write and is not retried. A CloudflareTunnel value
                    // that is not an object is replaced; other keys are kept.
                    if (doc["CloudflareTunnel"] is not JsonObject) doc["CloudflareTunnel"] = new JsonObject();
                    var newArr = new JsonArray();
                    foreach (var h in sanitized) newArr.Add(h);
                    doc["CloudflareTunnel"]!["Hostnames"] = newArr;
                    doc["CloudflareTunnel"]!["LastModifiedAt"] = DateTime.UtcNow.ToString("O");
                    doc["CloudflareTunnel"]!["LastModifiedBy"] = actorUser ?? "(unknown)";

                    // 3) Reescribir el archivo desde la posicion 0 (mismo stream, sin reabrir).
                    var updated = doc.ToJsonString(new JsonSerializerOptions { WriteIndented = true });
                    var bytes = new UTF8Encoding(encoderShouldEmitUTF8Identifier: false).GetBytes(updated);
                    stream.Position = 0;
                    // Truncation is needed because the new JSON can be shorter than the old;
                    // without it, old bytes would remain after the new content.
                    truncated = true;
                    stream.SetLength(0);
                    stream.Write(bytes, 0, bytes.Length);
                    stream.Flush(flushToDisk: true);
                } // stream disposed = file lock liberado.

                // 4) Validar JSON post-escritura + count match.
                var finalJson = File.ReadAllText(path, Encoding.UTF8);
                var finalRoot = JsonNode.Parse(finalJson)?.AsObject() ?? throw new InvalidOperationException("JSON corrupto post-escritura");
                var finalArr = finalRoot["CloudflareTunnel"]?["Hostnames"]?.AsArray();
                // Only the element count is checked, not the values. A mismatch restores the
                // backup and throws a non-IO exception, so it is not retried.
                if (finalArr == null || finalArr.Count != sanitized.Count)
                {
                    // Rollback: restaurar backup sobre el file (fail-safe).
                    File.Copy(attemptedBackupName, path, overwrite: true);
                    throw new InvalidOperationException("Validacion post-escritura: count mismatch. Backup restaurado.");
                }

                // 5) Purge backups antiguos.
                TryPurgeOldBackups();

                _logger.LogInformation("[CFHostStore] Hostnames actualizados: {Count} hosts (by {User}, attempt {Attempt})",
                    sanitized.Count, actorUser, attempt);
                return new WriteResult
                {
                    Ok = true,
                    Hostnames = sanitized,
                    Rejected = rejected,
                    BackupFile = Path.GetFileName(attemptedBackupName)
                };
            }
            catch (IOException ioEx) when (attempt < 3)
            {
                // Only attempts 1 and 2 get here. An IOException on attempt 3 falls to the general
                // catch below and returns its message.
                lastIoErr = ioEx;
                var waitMs = (int)Math.Pow(2, attempt) * 100; // 200/400ms
                _logger.LogWarning("[CFHostStore] Write attempt {Attempt} hit IO: {Msg}. Retrying in {Delay}ms.", attempt, ioEx.Message, waitMs);
                try { System.Threading.Thread.Sleep(waitMs); } catch {}
                // Si el backup ya se creo, eliminar para no acumular orphans en el proximo retry.
                // Si el archivo ya se trunco, restaurar el original desde el backup; si no se pudo, conservar el backup.
                if (truncated) { try { File.Copy(attemptedBackupName, path, overwrite: true); truncated = false; } catch {} }
                try { if (!truncated && !string.IsNullOrEmpty(attemptedBackupName) && File.Exists(attemptedBackupName)) File.Delete(attemptedBackupName); } catch {}
                continue;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[CFHostStore] Write FAIL: {Msg}", ex.Message);
                return new WriteResult { Ok = false, Error = ex.Message };
            }
        }
        // Llego aqui solo si los 3 intentos fallaron por IO.
        _logger.LogError(lastIoErr, "[CFHostStore] Write FAIL despues de 3 intentos: {Msg}", lastIoErr?.Message);
        return new WriteResult { Ok = false, Error = "No se pudo escribir Persistent.json despues de 3 intentos (lock persistente): " + (lastIoErr?.Message ?? "unknown") };
    }

    private void TryPurgeOldBackups()
    {
        try
        {
            var dir = new DirectoryInfo(GetBackupsDir());
            // Sorted newest first, skipping 10 keeps the ten newest, including the one just
            // written. Files not matching the pattern are never touched.
            var olds = dir.GetFiles("Persistent_*_cfhostnames.json")
                          .OrderByDescending(f => f.LastWriteTimeUtc)
                          .Skip(MAX_BACKUPS_RETAINED)
                          .ToList();
            foreach (var f in olds)
            {
                try { f.Delete(); } catch (Exception ex) { _logger.LogWarning("[CFHostStore] No se pudo borrar backup {Name}: {Msg}", f.Name, ex.Message); }
            }
            if (olds.Count > 0)
                _logger.LogInformation("[CFHostStore] Purga: {Count} backups antiguos eliminados (retain={Keep})", olds.Count, MAX_BACKUPS_RETAINED);
        }
        catch (Exception ex)
        {
            _logger.LogWarning("[CFHostStore] Purga de backups fallo (no critical): {Msg}", ex.Message);
        }
    }

    /// <summary>
    /// Sanitiza inputs: trim + lowercase, elimina vacios, dedup case-insensitive,
    /// valida pattern de dominio. Devuelve los aceptados y los rejected en <c>rejected</c>.
    /// </summary>
    private static List<string> SanitizeAndValidate(IEnumerable<string> input, out List<string> rejected)
    {
        rejected = new List<string>();
        var accepted = new List<string>();
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        if (input == null) return accepted;

        foreach (var raw in input)
        {
            if (string.IsNullOrWhiteSpace(raw)) continue;
            var candidate = raw.Trim().ToLowerInvariant();
            // The 253 limit applies to the trimmed, lowercased text, including any "*." prefix and
            // trailing dot.
            if (candidate.Length > 253) { rejected.Add(raw); continue; }  // RFC 1035
            if (!IsValidHostnamePattern(candidate)) { rejected.Add(raw); continue; }
            if (seen.Add(candidate)) accepted.Add(candidate);
        }
        return accepted;
    }

    /// <summary>
    /// Acepta dominios typical de Cloudflare Tunnel:
    ///   - Wildcard simple: *.domain.com
    ///   - Apex: domain.com
    ///   - Subdominios: app.domain.com
    /// Rechaza: el wildcard "*" solo, wildcards no-iniciales, labels vacios o con caracteres invalidos.
    /// </summary>
    private static bool IsValidHostnamePattern(string h)
    {
        // "*" anywhere but a leading "*." is rejected, e.g. "a.*.b.com" or "*foo.com". "*.*.com"
        // passes that check but fails later, since "*" is not a label character.
        if (string.IsNullOrEmpty(h)) return false;

        // El wildcard `*` simple (match-all) no se acepta desde la UI.
        if (h == "*") return false;

        // Wildcards intermedios NO son validos en DNS: "a.*.b.com" invalido.
        if (h.Contains('*') && !h.StartsWith("*.")) return false;

        // Strip wildcard prefix si existe
        string core = h.StartsWith("*.") ? h.Substring(2) : h;

        // No puede tener caracteres de control.
        foreach (var c in h) if (char.IsControl(c)) return false;

        // Punto final (FQDN) opcional.
        if (core.EndsWith(".")) core = core.Substring(0, core.Length - 1);
        if (core.Length == 0) return false;

        // Max por label 63 chars RFC 1035
        var labels = core.Split('.');
        // Only one trailing dot is removed, so "a.com.." keeps "a.com." and fails on its empty
        // last label.
        foreach (var lab in labels)
        {
            if (lab.Length == 0 || lab.Length > 63) return false;
            if (lab.StartsWith("-") || lab.EndsWith("-")) return false;
            foreach (var c in lab)
            {
                // char.IsLetterOrDigit also accepts non-ASCII letters and digits; underscores
                // fail. A single label such as "localhost" is accepted.
                if (!(char.IsLetterOrDigit(c) || c == '-')) return false;
            }
        }
        return true;
    }

    /// <summary>
    /// Hostnames and BackupFile are set only on success, and BackupFile holds the file name without
    /// its folder. Rejected is absent on some failures.
    /// </summary>
    public class WriteResult
    {
        public bool Ok { get; set; }
        public string Error { get; set; }
        public List<string> Hostnames { get; set; }
        public List<string> Rejected { get; set; }
        public string BackupFile { get; set; }
    }
}
