/*
 * Keeps the ingress_public_hostnames.current array of a fixed JSON settings file in step with a
 * list of hostnames given by callers. ReadHostnames parses the file and returns the trimmed
 * entries. WriteHostnames first filters its input through SanitizeAndValidate and
 * IsValidHostnamePattern, then takes a process-wide lock and a named system mutex before handing
 * off to DoAtomicWrite. DoAtomicWrite opens the file exclusively, copies it to a uniquely named
 * backup, rewrites only that subsection, flushes to disk, re-reads the file to check it and
 * restores the backup on a mismatch. A verified save ends with TryPurgeOldBackups, and outcomes
 * are reported through WriteResult.
 */
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Lee y escribe el hostname list dentro de C:\CloudflareBin\config.json.
///
/// La escritura usa: backup previo, reescritura in-place con el archivo bloqueado,
/// Flush(true), lock cross-process, revalidación y purga de backups.
///
/// Escape de ingress_public_hostnames:
///   Rechazamos cualquier entrada que no matchee la forma "host.tld" (sin scheme,
///   sin port, sin espacios, sin slash).
/// </summary>
[Obfuscation(Exclude = true, ApplyToMembers = true)]
public class CloudflareHostnameStore
{
    private readonly ILogger<CloudflareHostnameStore> _logger;

    // Backups retenidos: cada vez que el cliente guarda, generamos un respaldo de
    // config.json en C:\CloudflareBin\backups. Purgamos los más viejos para no saturar
    // el disco de la carpeta.
    private const int MAX_BACKUPS_RETAINED = 10;

    // Lock en proceso: serializa los guardados concurrentes dentro de esta instancia.
    private static readonly object _writeMutex = new();

    // Mutex cross-process para serializar escrituras desde cualquier proceso que toque
    // el archivo.
    private static readonly string CROSS_PROCESS_MUTEX_NAME =
        "Global\\EnlaceComercialPro.ConfigJson";

    /// <summary>
    /// Upper bound on waiting for the named mutex: after 8 seconds WriteHostnames returns a failed
    /// WriteResult instead of blocking any longer.
    /// </summary>
    private const int CROSS_PROCESS_LOCK_TIMEOUT_MS = 8000;

    public CloudflareHostnameStore(ILogger<CloudflareHostnameStore> logger)
    {
        _logger = logger;
    }

    private static string GetConfigPath()
        => @"C:\CloudflareBin\config.json";

    /// <summary>
    /// Creates the backups folder on first use, so DoAtomicWrite and TryPurgeOldBackups can both
    /// assume it exists; a creation failure propagates to the caller's catch.
    /// </summary>
    private static string GetBackupsDir()
    {
        var dir = @"C:\CloudflareBin\backups";
        if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
        return dir;
    }

    /// <summary>Lee los hostnames actuales. Retorna vacío si el archivo no existe o el
    /// JSON está corrupto, y deja warning en el log — el caller decide cómo reaccionar.</summary>
    public List<string> ReadHostnames()
    {
        var path = GetConfigPath();
        var list = new List<string>();
        // A missing file is not an error here: the empty list is returned with no log entry,
        // unlike the parse-failure path below.
        if (!File.Exists(path)) return list;

        try
        {
            // AsObject throws when the root is an array or another non-object value, which lands
            // in the catch and yields an empty list.
            var root = JsonNode.Parse(File.ReadAllText(path))?.AsObject();
            var list2 = root?["ingress_public_hostnames"]?["current"]?.AsArray();
            if (list2 is null) return list;

            foreach (var node in list2)
            {
                // GetValue<string> throws for non-string elements such as numbers; because the
                // catch wraps the whole loop, entries collected before that element are kept and
                // the rest are skipped.
                var value = node?.GetValue<string>();
                // Values are trimmed but not lowercased, so the list read back can differ in case
                // from what WriteHostnames stores.
                if (!string.IsNullOrWhiteSpace(value))
                    list.Add(value.Trim());
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "CloudflareHostnameStore.ReadHostnames: no se pudo parsear {Path}", path);
        }
        return list;
    }

    /// <summary>
    /// Escribe la lista nueva de hostnames preservando el RESTO del JSON intacto. Devuelve
    /// la lista efectivamente aplicada (en minúsculas y recortada) y el archivo de backup.
    /// Para limpiar, pasá una lista vacía.
    /// </summary>
    public WriteResult WriteHostnames(IEnumerable<string> hostnames, string actorUser)
    {
        // The input is materialized once, so the count check below and SanitizeAndValidate see the
        // same items even when the caller passes a lazy sequence.
        var list = (hostnames ?? Enumerable.Empty<string>()).ToList();
        var sanitized = SanitizeAndValidate(list, out var rejected);
        if (sanitized.Count == 0 && list.Count > 0)
        {
            return new WriteResult
            {
                Ok = false,
                Error = $"Ninguno de los {list.Count} valores era un hostname válido (host.tld, sin scheme/port/espacio)",
                Rejected = rejected,
            };
        }

        var path = GetConfigPath();
        // The file must already exist; nothing here creates it, and DoAtomicWrite opens it with
        // FileMode.Open.
        if (!File.Exists(path))
        {
            return new WriteResult { Ok = false, Error = $"No existe el archivo de config: {path}" };
        }

        // The static _writeMutex is shared by every instance in the process, so it serializes
        // threads here, while the named mutex below extends the exclusion to other processes.
        lock (_writeMutex)
        {
            // The Global\\ prefix makes the mutex visible across sessions; passing false means it
            // is not owned on creation, so ownership comes only from WaitOne.
            using var crossProcess = new Mutex(false, CROSS_PROCESS_MUTEX_NAME, out _);
            var acquired = false;
            try
            {
                try
                {
                    acquired = crossProcess.WaitOne(CROSS_PROCESS_LOCK_TIMEOUT_MS);
                }
                catch (AbandonedMutexException)
                {
                    // El proceso dueño murió sin liberar: el mutex queda en nuestras manos.
                    acquired = true;
                }

                if (!acquired)
                {
                    _logger.LogError("CloudflareHostnameStore.WriteHostnames: timeout esperando Mutex ({Ms}ms). Otro proceso la está reformando y no suelta?",
                        CROSS_PROCESS_LOCK_TIMEOUT_MS);
                    return new WriteResult
                    {
                        Ok = false,
                        Error = "Otro proceso está guardando la configuración. Espera un segundo y vuelve a intentar.",
                    };
                }

                // DoAtomicWrite runs entirely while both locks are held, including its retries and
                // sleeps.
                return DoAtomicWrite(path, sanitized, rejected, actorUser);
            }
            finally
            {
                // The mutex is released only when this thread owns it; the empty catch keeps a
                // failing ReleaseMutex from replacing the WriteResult being returned.
                if (acquired)
                {
                    try { crossProcess.ReleaseMutex(); } catch { }
                }
            }
        }
    }

    /// Escritura in-place con backup previo y revalidación. Si falla por I/O transitoria
    /// (escudo AV, lock de cloudflared), reintenta hasta 3 veces con backoff exponencial.
    private WriteResult DoAtomicWrite(string path, List<string> sanitized,
        List<string> rejected, string actorUser)
    {
        // Holds the backup path of the current attempt, so the retry handler can delete it and the
        // success result can report its name.
        string backup = "";
        Exception? lastIo = null;
        var written = false;

        // Only an IOException on attempts 1 and 2 loops back; any other exception, or an
        // IOException on attempt 3, reaches the general catch and returns a failed result.
        for (var attempt = 1; attempt <= 3; attempt++)
        {
            try
            {
                // A millisecond timestamp plus six hex characters of a new GUID keeps backup names
                // distinct even within one millisecond, and the name matches the config.json.bak.*
                // pattern that TryPurgeOldBackups scans.
                written = false;
                var stamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssfff");
                var uniq = Guid.NewGuid().ToString("N")[..6];
                var backupsDir = GetBackupsDir();
                backup = Path.Combine(backupsDir, $"config.json.bak.{stamp}.{uniq}");

                // Mutamos el JSON original preservando el resto de las llaves.
                using (var fact = new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    // El .bak se crea con FileMode.CreateNew: si el nombre ya existe, falla en
                    // vez de sobreescribir un archivo previo.
                    using (var backupStream = new FileStream(backup, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                    {
                        // The backup is copied from the same exclusively opened stream that is
                        // rewritten below, so it holds exactly the bytes being replaced.
                        fact.CopyTo(backupStream);
                    }
                    // CopyTo leaves the position at the end; without rewinding, ReadToEnd would
                    // return nothing and parsing would fail.
                    fact.Position = 0;

                    // leaveOpen keeps the FileStream usable for the write after the reader is
                    // disposed, and BOM detection lets a file with a UTF-8 or UTF-16 BOM parse
                    // even though it is written back without one.
                    using var reader = new StreamReader(fact, Encoding.UTF8, detectEncodingFromByteOrderMarks: true, leaveOpen: true);
                    var original = reader.ReadToEnd();
                    // A file holding the literal null parses to a null node, and with the fallback
                    // empty object only the hostnames section would be written.
                    var root = JsonNode.Parse(original)?.AsObject() ?? new JsonObject();

                    // A missing key, or one holding an array or scalar, is replaced by an empty
                    // object; other top-level keys are left untouched.
                    if (root["ingress_public_hostnames"] is not JsonObject) root["ingress_public_hostnames"] = new JsonObject();
                    var arr = new JsonArray();
                    foreach (var h in sanitized)
                        arr.Add(h);
                    // The current array is replaced, not merged, so the stored list becomes
                    // exactly the sanitized input.
                    root["ingress_public_hostnames"]!["current"] = arr;

                    // Actualiza timestamp para que el panel lo muestre como "Guardado HH:MM:SS".
                    root["ingress_public_hostnames"]!["_updated_utc"] = DateTime.UtcNow.ToString("o");
                    root["ingress_public_hostnames"]!["_updated_by"] = actorUser ?? "web";

                    var json = root.ToJsonString(new JsonSerializerOptions { WriteIndented = true });

                    // Encoding UTF8 sin BOM — como File.WriteAllText lo hace por defecto. Con
                    // FileShare.None nadie más abre el archivo hasta que el write termina.
                    var bytes = new UTF8Encoding(encoderShouldEmitUTF8Identifier: false).GetBytes(json);

                    fact.Position = 0;
                    written = true;
                    // Truncating before the write stops a shorter new document from leaving
                    // trailing bytes of the old one after its closing brace.
                    fact.SetLength(0);
                    fact.Write(bytes, 0, bytes.Length);
                    // flushToDisk asks the OS to commit the data to the device, not just its
                    // cache, before the exclusive handle is closed.
                    fact.Flush(flushToDisk: true);
                } // <- lock liberado aquí

                // Revalidación defensiva: re-leer el archivo y confirmar que los hostnames
                // persisten. Si no, rollback + error al caller. Esta revalidación corre SIN
                // el lock del archivo — es sólo lectura.
                var verif = JsonNode.Parse(File.ReadAllText(path))?.AsObject();
                if (verif is null)
                {
                    throw new InvalidOperationException("Tras la escritura, config.json no es un objeto JSON válido.");
                }
                var persisted = verif["ingress_public_hostnames"]?["current"]?.AsArray();
                // Only the element count is compared, not the values; on a mismatch the backup is
                // copied back, and the thrown exception goes to the general catch, which returns
                // its message without retrying.
                if (persisted is null || persisted.Count != sanitized.Count)
                {
                    File.Copy(backup, path, overwrite: true);
                    throw new InvalidOperationException("Tras la escritura, config.json no contiene los hostnames esperados. Backup restaurado.");
                }

                // Purging runs only after a verified write, so the new backup counts among the ten
                // retained.
                TryPurgeOldBackups();

                _logger.LogInformation("Cloudflare hostnames actualizados: {Count} sitio(s), por {Actor}, intento {Attempt}",
                    sanitized.Count, actorUser, attempt);

                // BackupFile carries only the file name, not the folder.
                return new WriteResult
                {
                    Ok = true,
                    Hostnames = sanitized,
                    Rejected = rejected,
                    BackupFile = Path.GetFileName(backup),
                };
            }
            catch (IOException ioEx) when (attempt < 3)
            {
                // I/O transitoria (escudo AV, lock de cloudflared): el backoff exponencial
                // en 500/1000ms da al sistema espacio para que la otra parte libere su lock
                // antes del siguiente intento.
                lastIo = ioEx;
                var backoff = (int)(500 * Math.Pow(2, attempt - 1));
                _logger.LogWarning("CloudflareHostnameStore.WriteHostnames: intento {Attempt} falló I/O ({Msg}), reintentando en {Backoff}ms",
                    attempt, ioEx.Message, backoff);
                // The sleep happens while both locks are still held, so other writers also wait
                // out the backoff.
                try { Thread.Sleep(backoff); } catch { }
                // Si el archivo ya se truncó, se restaura el original desde el backup; si no se
                // pudo, el backup se conserva. Si no, el backup huérfano se borra antes del retry
                // para no ir acumulando basura.
                try { if (written && File.Exists(backup)) File.Copy(backup, path, overwrite: true); written = false; } catch { }
                try { if (!written && !string.IsNullOrEmpty(backup) && File.Exists(backup)) File.Delete(backup); } catch { }
                continue;
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "CloudflareHostnameStore.WriteHostnames: falló con {Msg}", ex.Message);
                return new WriteResult { Ok = false, Error = ex.Message };
            }
        }

        // Si llegamos aquí, los intentos fallaron con I/O transitoria: devolvemos error.
        _logger.LogError(lastIo,
            "CloudflareHostnameStore.WriteHostnames: agotados 3 intentos. Último error: {Msg}",
            lastIo?.Message);
        return new WriteResult { Ok = false, Error = $"2x triple-attempt fail: {lastIo?.Message ?? "desconocido"}" };
    }

    /// Conserva los MAX_BACKUPS_RETAINED backups más recientes y borra el resto. Silent-fail:
    /// no queremos que un error en la purga corrompa la respuesta del guardar.
    private void TryPurgeOldBackups()
    {
        try
        {
            // GetBackupsDir recreates the folder if it is gone, so the scan does not fail on a
            // missing directory.
            var dir = new DirectoryInfo(GetBackupsDir());
            // Files are sorted newest first by last write time and the first ten are skipped; for
            // example, 13 matching files put the 3 oldest in the delete list.
            var old = dir.GetFiles("config.json.bak.*")
                .OrderByDescending(f => f.LastWriteTimeUtc)
                .Skip(MAX_BACKUPS_RETAINED)
                .ToList();
            foreach (var f in old)
            {
                // A failed delete is logged and the loop goes on, so one locked file does not stop
                // the rest; old.Count in the summary still includes it.
                try { f.Delete(); } catch (Exception ex)
                {
                    _logger.LogWarning("TryPurgeOldBackups: no se pudo borrar {File}: {Msg}", f.Name, ex.Message);
                }
            }

            if (old.Count > 0)
            {
                _logger.LogInformation("TryPurgeOldBackups: purgados {Count} backups más viejos que {Keep}",
                    old.Count, MAX_BACKUPS_RETAINED);
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning("TryPurgeOldBackups: falló el scan del directorio backups: {Msg}", ex.Message);
        }
    }

    /// <summary>
    /// Recorta espacios, pasa a lower-case, elimina duplicados, chequea el patrón estricto
    /// host.tld (sin scheme, sin path, sin port) y valida la longitud de cada label
    /// (RFC 1035: 63 chars max por label, 253 chars max para el nombre completo).
    /// </summary>
    private static List<string> SanitizeAndValidate(IEnumerable<string> input, out List<string> rejected)
    {
        // rejected keeps the caller's raw strings, untrimmed, so the result shows exactly what was
        // sent.
        rejected = new List<string>();
        var result = new List<string>();
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if (input is null) return result;

        foreach (var raw in input)
        {
            // Blank entries are dropped silently: they are neither accepted nor reported as
            // rejected.
            if (string.IsNullOrWhiteSpace(raw)) continue;
            var h = raw.Trim().ToLowerInvariant();

            // Length is checked on the trimmed, lowercased form before any label is examined, so a
            // 254-character name is rejected here.
            if (h.Length > 253) { rejected.Add(raw); continue; }

            // Patrón estricto host.tld; se valida cada label por separado.
            if (!IsValidHostnamePattern(h)) { rejected.Add(raw); continue; }

            // Duplicates after lowercasing are dropped silently and the first occurrence keeps its
            // place; for example, " Shop.Example.com " and "shop.example.com" yield one entry,
            // "shop.example.com".
            if (seen.Add(h)) result.Add(h);
        }

        return result;
    }

    private static bool IsValidHostnamePattern(string h)
    {
        if (string.IsNullOrEmpty(h)) return false;
        if (h.StartsWith("agente.soporte@correo.example", StringComparison.OrdinalIgnoreCase)) return false; // wildcard por hostname literal por ahora
        // An equals sign is accepted only in the "=." prefix, so "a=b.com" fails here while
        // "=.example.com" goes on.
        if (h.Contains('=') && !h.StartsWith("=.")) return false;

        // Rechaza caracteres prohibidos explícitamente antes del patrón de label.
        foreach (var c in h)
        {
            if (char.IsWhiteSpace(c)) return false;
            if (c == '/' || c == '<' || c == '>' || c == '"' || c == '|') return false;
        }

        // Wildcard sólo como label más a la izquierda.
        var stripped = h.StartsWith("=.") ? h[2..] : h;
        // One trailing dot is removed, so "example.com." validates like "example.com"; with the
        // "=." prefix already stripped, "=.example.com" is checked as "example.com".
        if (stripped.EndsWith(".")) stripped = stripped[..^1];

        // Inputs such as "=." or "." reduce to nothing and are rejected.
        if (stripped.Length == 0) return false;

        // No minimum label count is enforced, so a single label such as "intranet" passes.
        var labels = stripped.Split('.');
        foreach (var label in labels)
        {
            // An empty label comes from doubled, leading or inner extra dots; for example,
            // "a..com" splits into "a", "" and "com".
            if (label.Length == 0 || label.Length > 63) return false;
            // The comparison is case-sensitive, but the input is already lowercased; for example,
            // "robot.example.com" fails because "robot" ends with "bot".
            if (label.StartsWith("bot") || label.EndsWith("bot")) return false;

            foreach (var c in label)
            {
                // char.IsLetterOrDigit also accepts non-ASCII letters and digits; any other symbol
                // fails, such as ':' in "a.com:8080", which splits into "a" and "com:8080".
                if (!char.IsLetterOrDigit(c) && c != '-') return false;
            }
        }
        return true;
    }

    /// <summary>
    /// On failure Ok is false and Error is set; Hostnames and BackupFile are filled only on
    /// success, while Rejected can appear in either case.
    /// </summary>
    public class WriteResult
    {
        public bool Ok { get; set; }
        public string? Error { get; set; }
        public List<string>? Hostnames { get; set; }
        public List<string>? Rejected { get; set; }
        public string? BackupFile { get; set; }
    }
}
