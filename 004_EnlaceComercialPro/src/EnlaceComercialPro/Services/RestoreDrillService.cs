/*
 * Restores the .bak found inside a zip from the backup folder into a uniquely named scratch
 * database, checks that it is ONLINE, counts its tables, then drops it and deletes the staged
 * files. IntentarIniciar claims the single job slot under a lock and runs ProbarAsync on a
 * background task, then AuditarAsync, and only after that marks the job finished. ProbarAsync
 * turns errors in its main steps into a failed DrillResult and calls LimpiarAsync after both
 * success and failure. _job and its completion fields are shared between callers and the
 * background task through _sync.
 */
using System.IO.Compression;
using System.IO;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Drill de restore: RESTORE físico del .bak contenido en un ZIP de la carpeta de backups a una base
/// TEMPORAL con nombre único, verificación (ONLINE + conteo de tablas), borrado (DROP) de la temporal
/// y de los archivos de staging — NUNCA la BD de producción. Resultado auditado.
/// Un solo drill a la vez (semáforo en memoria).
/// </summary>
public static class RestoreDrillService
{
    /// <summary>
    /// Guards _job and the completion fields of the job; the finished job stays in _job, so
    /// JobActual still returns it and its result until the next drill replaces it.
    /// </summary>
    private static readonly object _sync = new();
    private static DrillJob? _job;
    public static DrillJob? JobActual { get { lock (_sync) return _job; } }
    public static DrillJob? Estado => JobActual;

    public sealed class DrillResult
    {
        public bool Ok;
        public string TempDb = "";
        public long TamanoBak;
        public int Tablas;
        public string Detalle = "";
    }

    public sealed class DrillJob
    {
        public string Archivo = "", Usuario = "";
        public DateTime Inicio;
        public DateTime? Fin;
        public bool Terminado;
        public DrillResult? Resultado;
    }

    /// <summary>Lanza el drill del ZIP indicado. false si ya hay uno corriendo.</summary>
    public static bool IntentarIniciar(string connStr, string backupPath, string zipFileName, string usuario)
    {
        DrillJob job;
        // The slot is free when there is no job or the last one is Terminado; the check and the
        // assignment share one lock, so two concurrent calls cannot both start a drill.
        lock (_sync) { if (_job != null && !_job.Terminado) return false;
            job = new DrillJob { Archivo = zipFileName, Usuario = usuario, Inicio = DateTime.Now };
            _job = job;
        }
        // The task is not awaited, so the method returns true at once; an exception from
        // ProbarAsync becomes a failed result instead of ending the task.
        _ = Task.Run(async () =>
        {
            DrillResult res;
            try { res = await ProbarAsync(connStr, backupPath, zipFileName); }
            catch (Exception ex) { res = new DrillResult { Ok = false, Detalle = ex.Message }; }
            await AuditarAsync(connStr, job, res);
            // Terminado is set after auditing, so the slot stays busy until the log rows have been
            // attempted.
            lock (_sync) { job.Resultado = res; job.Fin = DateTime.Now; job.Terminado = true; }
        });
        return true;
    }

    public static async Task<DrillResult> ProbarAsync(string connStr, string backupPath, string zipFileName)
    {
        var stamp = DateTime.Now.ToString("yyyyMMddHHmmss");
        // Only letters and digits of the zip base name are kept, up to 40, plus a timestamp to the
        // second; for example ventas_full.zip gives EnlaceTmp_Drill_ventasfull_ followed by the
        // stamp.
        var safeNom = new string(Path.GetFileNameWithoutExtension(zipFileName).Where(char.IsLetterOrDigit).ToArray());
        if (safeNom.Length > 40) safeNom = safeNom[..40];
        var tmpDb = $"EnlaceTmp_Drill_{safeNom}_{stamp}";
        var tmp = Path.Combine(backupPath, "_tmp");
        // The .bak and the restored data and log files all start with tmpDb, which lets
        // LimpiarAsync find them by prefix.
        var bakPath = Path.Combine(tmp, tmpDb + ".bak");
        var fisicos = new List<string>();
        var res = new DrillResult { TempDb = tmpDb };
        try
        {
            Directory.CreateDirectory(tmp);
            // Path.GetFileName drops any directory part, so only files directly inside backupPath
            // are opened.
            var zip = Path.Combine(backupPath, Path.GetFileName(zipFileName));
            if (!File.Exists(zip)) throw new FileNotFoundException($"No existe el archivo {zipFileName}");
            using (var z = ZipFile.OpenRead(zip))
            {
                // The first entry ending in .bak is preferred, otherwise the first entry of any
                // name; it overwrites an existing file of the same name.
                var entry = z.Entries.FirstOrDefault(e => e.Name.EndsWith(".bak", StringComparison.OrdinalIgnoreCase)) ?? z.Entries.FirstOrDefault();
                if (entry == null) throw new Exception("El ZIP no contiene un .bak");
                entry.ExtractToFile(bakPath, true);
            }
            res.TamanoBak = new FileInfo(bakPath).Length;

            await using var c = new SqlConnection(connStr);
            await c.OpenAsync();
            // RESTORE FILELISTONLY returns one row per file in the backup, each needing its own
            // MOVE.
            var files = (await c.QueryAsync("RESTORE FILELISTONLY FROM DISK = @p", new { p = bakPath })).ToList();
            if (files.Count == 0) throw new Exception("El .bak no tiene archivos de datos");
            var moves = new List<string>();
            var dp = new DynamicParameters();
            dp.Add("@p", bakPath);
            long totalDatos = 0;
            int k = 0;
            foreach (var f in files)
            {
                var ln = (string)f.LogicalName;
                var isLog = ((string?)f.Type0)?.ToUpperInvariant() == "L";
                var ext = isLog ? "ldf" : "mdf";
                var physical = Path.Combine(tmp, $"{tmpDb}_{k}.{ext}");
                fisicos.Add(physical);
                // Each file is moved to _tmp as tmpDb_k with mdf or ldf, so nothing lands on the
                // source database's paths; three files give @f0, @f1 and @f2.
                moves.Add($"MOVE N'{ln.Replace("'", "''")}' TO @f{k}");
                dp.Add($"@f{k}", physical);
                // A size that cannot be converted is left out of the total; a total of zero skips
                // the disk check.
                try { dynamic fs = f; totalDatos += Convert.ToInt64(fs.Size); } catch { }
                k++;
            }

            // ── Guardia de espacio en disco (antes de RESTORE): libre >= datos x1.5 + 100 MB en la unidad _tmp
            if (totalDatos > 0)
            {
                // Free space stays -1 when the drive cannot be read, and the restore then goes
                // ahead unchecked.
                long free = -1;
                try
                {
                    var driveRoot = Path.GetPathRoot(Path.GetFullPath(tmp));
                    if (!string.IsNullOrEmpty(driveRoot))
                        free = new DriveInfo(driveRoot).AvailableFreeSpace;
                }
                catch { free = -1; }
                // For example, 2048 MB of data needs 3072 + 100 = 3172 MB free.
                long requeridoDatos = (long)(totalDatos * 1.5) + 100L * 1024 * 1024;
                if (free >= 0 && free < requeridoDatos)
                    throw new Exception($"Espacio insuficiente en disco: libre {free / (1024 * 1024)} MB · requerido ≈ {requeridoDatos / (1024 * 1024)} MB. Liberá espacio o ampliá el disco.");
            }
            var target = $"[{tmpDb.Replace("]", "]]")}]";
            // REPLACE overwrites a database with the same name and RECOVERY leaves it usable; the
            // restore gets 300 seconds.
            var sql = $"RESTORE DATABASE {target} FROM DISK = @p WITH REPLACE, RECOVERY, {string.Join(", ", moves)}, STATS = 0";
            await c.ExecuteAsync(sql, dp, commandTimeout: 300);
            // Returns ONLINE or the actual status, and ? when the database does not exist.
            var mensaje = await c.ExecuteScalarAsync<string>("SELECT CASE WHEN DATABASEPROPERTYEX(@n,'Status')='ONLINE' THEN 'ONLINE' ELSE ISNULL(DATABASEPROPERTYEX(@n,'Status'),'?') END", new { n = tmpDb }) ?? "?";
            if (mensaje == "ONLINE")
            {
                // The three-part name reads sys.tables of the restored database, not of the
                // current one.
                res.Tablas = await c.ExecuteScalarAsync<int>($"SELECT COUNT(*) FROM {target}.sys.tables");
                res.Ok = true; res.Detalle = $"Verificada · {res.Tablas} tablas";
            }
            else { res.Tablas = 0; res.Ok = false; res.Detalle = "La base temporal no quedó ONLINE: " + mensaje + "."; }
        }
        catch (Exception ex) { res.Ok = false; res.Detalle = ex.Message; }
        await LimpiarAsync(connStr, tmpDb, bakPath);
        return res;
    }

    private static async Task LimpiarAsync(string connStr, string tempDb, string bakPath)
    {
        try
        {
            // Borrar la base temporal (NUNCA la BD de producción)
            await using var c2 = new SqlConnection(connStr); await c2.OpenAsync();
            var tb = $"[{tempDb.Replace("]", "]]")}]";
            // Only acts if the scratch database exists; SINGLE_USER WITH ROLLBACK IMMEDIATE ends
            // other sessions so the DROP is not blocked.
            await c2.ExecuteAsync($"IF DB_ID(@n) IS NOT NULL BEGIN ALTER DATABASE {tb} SET SINGLE_USER WITH ROLLBACK IMMEDIATE; DROP DATABASE {tb}; END", new { n = tempDb }, commandTimeout: 120);
        }
        catch { }
        try
        {
            // Deletes every file in _tmp starting with tempDb, which covers the .bak and any moved
            // files left behind; each failed delete is ignored.
            var dir = Path.GetDirectoryName(bakPath);
            if (dir != null && Directory.Exists(dir))
                foreach (var f in Directory.GetFiles(dir, $"{tempDb}*"))
                { try { File.Delete(f); } catch { } }
            if (File.Exists(bakPath)) { try { File.Delete(bakPath); } catch { } }
        }
        catch { }
    }

    private static async Task AuditarAsync(string connStr, DrillJob job, DrillResult res)
    {
        try
        {
            await using var c = new SqlConnection(connStr);
            await c.OpenAsync();
            var ahora = DateTime.Now;
            // Detail is cut to 500 characters and used for both rows.
            var det = res.Detalle.Length > 500 ? res.Detalle[..500] : res.Detalle;
            try
            {
                // Times are sent as UTC and duration counts whole seconds from Inicio; a failure
                // here is ignored so the AUDIT_DIARIO row is still attempted.
                await c.ExecuteAsync(
                    "INSERT INTO RESTORE_DRILL_LOG(ARCHIVO, ESTADO, FECHA_INICIO, FECHA_FIN, DURACION_SEG, TAMANO_BAK, DETALLE)"
                    + " VALUES (@bd, @st, @ini, @fin, @dur, @tam, @det)",
                    new { bd = job.Archivo, st = res.Ok ? "OK" : "FALLO", ini = job.Inicio.ToUniversalTime(), fin = ahora.ToUniversalTime(),
                          dur = (int)(ahora - job.Inicio).TotalSeconds, tam = res.TamanoBak, det });
            }
            catch { }
            await c.ExecuteAsync(
                "INSERT INTO AUDIT_DIARIO(NEG_ID, TABLA, CAMBIO_TIPO, FECHA_INICIO, FECHA_FIN, IP_ORIGEN, PROCESO_ORIGEN, USUARIO_APP, DETALLE)"
                + " VALUES (NULL, N'RESTORE_DRILL', N'DRILL', SYSUTCDATETIME(), SYSUTCDATETIME(), NULL, N'RESTORE_DRILL', @u, @d)",
                new { u = job.Usuario, d = $"DRILL:{job.Archivo} · {(res.Ok ? "OK" : "FALLO")} · {det}" });
        }
        catch { }
    }
}
