/*
 * Writes a JSON state file for one database under a fixed root folder and narrows the Windows
 * access rights on that folder and file. SeedAsync checks the name, creates the folder, restricts
 * its rights, serializes the payload, writes the file and then restricts the file itself. Exists
 * checks the same path without reading it. Both rights changes run icacls as a child process and
 * only log their failures, so a write can succeed even when the rights were left unchanged.
 */
using System.Diagnostics;
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Seeds a database's per-DB state JSON file (Data\state\{Db}\state.json).
///
/// ## Why this exists
/// The asistente bridge resolves the SQL connection for a given database
/// name by reading this per-DB state file. It is the ground truth for the
/// per-DB connection string, RFC and display name. A freshly provisioned
/// database has no such file yet; seeding here writes it.
///
/// ## Failure posture (FAIL-SOFT)
/// A failure to write the JSON never throws: it is logged and reported as
/// Ok=false. The caller should treat this as best-effort and log, never unwind.
/// </summary>
public class StateFileSeeder
{
    /// <summary>
    /// Root directory of the per-DB state folders.
    /// </summary>
    private static readonly string StateDir =
        @"C:\ProgramData\Enlace360\Data\state";

    private readonly ILogger<StateFileSeeder> _logger;

    public StateFileSeeder(ILogger<StateFileSeeder> logger)
    {
        _logger = logger;
    }

    /// <summary>All inputs needed by <see cref="SeedAsync"/>.</summary>
    public sealed record SeedOptions(
        string DbName,            // e.g. EnlaceXAXX010101000_Cliente_1C3FE6
        string DataSource,        // e.g. SERVIDOR,1433
        string? Rfc,              // matches CONFIGURACION_GLOBAL(1,'EMP_RFC') of the target DB
        string? DisplayName,      // CONFIGURACION_GLOBAL(1,'EMP_NOMBRE') — used by the picker UI
        string SwitchedBy = "asistente-bridge-pool"
    );

    /// <summary>
    /// Ok true comes with the written Path and a null Error; Ok false comes with a null Path and an
    /// Error text, either from a name check or from the caught exception.
    /// </summary>
    public sealed record SeedResult(bool Ok, string? Path, string? Error);

    // True when the state file of the given database exists.
    public bool Exists(string dbName)
        => File.Exists(Path.Combine(StateDir, dbName, "state.json"));

    /// <summary>
    /// Writes the per-DB state JSON and restricts the access rights of its
    /// folder and file. Returns Ok=false for invalid inputs and for file
    /// faults (disk full, permissions), which are logged, never thrown.
    /// </summary>
    public async Task<SeedResult> SeedAsync(SeedOptions opts)
    {
        try
        {
            // The name checks return before any disk access, so a rejected name creates no
            // folder.
            if (string.IsNullOrWhiteSpace(opts.DbName))
                return new SeedResult(false, null, "DbName required");
            // Refuse anything outside the expected database naming.
            if (!opts.DbName.StartsWith("EnlaceXAXX010101000_", StringComparison.OrdinalIgnoreCase))
                return new SeedResult(false, null, "DbName outside allowlist");
            // The name must be a single folder name directly under StateDir.
            if (opts.DbName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0
                || opts.DbName.IndexOfAny(new[] { '\\', '/' }) >= 0)
                return new SeedResult(false, null, "DbName outside allowlist");

            // For example, EnlaceXAXX010101000_Cliente_1C3FE6 gives
            // StateDir\EnlaceXAXX010101000_Cliente_1C3FE6\state.json.
            string dir = Path.Combine(StateDir, opts.DbName);
            string path = Path.Combine(dir, "state.json");

            // Ensure state dir exists. CreateDirectory is idempotent + cheap.
            Directory.CreateDirectory(dir);
            // The folder is locked before the file is written. A failure here is only logged
            // inside RestrictAclAsync and does not stop the write.
            await RestrictAclAsync(dir, true);

            // A null Rfc becomes an empty string and a null DisplayName falls back to DbName, so
            // every key is always written; SwitchedAtUtc uses the round-trip ISO 8601 form.
            var payload = new
            {
                DbName = opts.DbName,
                DataSource = opts.DataSource,
                Rfc = opts.Rfc ?? "",
                DisplayName = opts.DisplayName ?? opts.DbName,
                SwitchedAtUtc = DateTime.UtcNow.ToString("o"),
                SwitchedBy = opts.SwitchedBy,
                SeededBy = "Seeded por EnlaceComercialPro (BD creada desde el ShowRoom)"
            };
            var json = JsonSerializer.Serialize(payload, new JsonSerializerOptions { WriteIndented = true });
            // Any existing file is replaced, and the encoder emits no byte order mark, so the file
            // starts directly with the JSON text.
            File.WriteAllText(path, json, new UTF8Encoding(encoderShouldEmitUTF8Identifier: false));
            // The file gets its own non-inherited grants, so its rights do not depend on what
            // happened to the folder.
            await RestrictAclAsync(path, false);

            _logger?.LogInformation(
                "State JSON seeded at {Path} for {Db} ({Server})",
                path, opts.DbName, opts.DataSource);

            return new SeedResult(true, path, null);
        }
        catch (Exception ex)
        {
            // FAIL-SOFT: log and return Ok=false so the caller continues.
            _logger?.LogWarning(ex,
                "StateFileSeeder.SeedAsync failed for {Db} — provisioning continues without state file",
                opts.DbName);
            // Only the exception message is returned; the full exception goes to the log.
            return new SeedResult(false, null, ex.Message);
        }
    }

    // Replaces the inherited access rights of a state folder or file.
    // Failures are logged only.
    private async Task RestrictAclAsync(string path, bool isDir)
    {
        // Starting and waiting on the process are both inside this try, so a missing icacls.exe
        // ends as a logged error and never as an exception to SeedAsync.
        try
        {
            // /inheritance:r drops inherited entries, and each /grant:r replaces any explicit
            // entry for its SID with full control (F); on a folder, (OI)(CI) passes those grants
            // on to files and subfolders.
            string[] args = isDir
                ? new[] { path, "/inheritance:r", "/grant:r", "*S-1-5-18:(OI)(CI)F", "/grant:r", "*S-1-5-32-544:(OI)(CI)F" }
                : new[] { path, "/inheritance:r", "/grant:r", "*S-1-5-18:F", "/grant:r", "*S-1-5-32-544:F" };

            var psi = new ProcessStartInfo
            {
                FileName = "icacls.exe",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true
            };
            // ArgumentList passes each item as a separate argument, so paths with spaces need no
            // manual quoting.
            foreach (var arg in args)
                psi.ArgumentList.Add(arg);

            using var proc = Process.Start(psi)
                ?? throw new InvalidOperationException("icacls could not be started");
            await proc.WaitForExitAsync();
            // Only a nonzero exit code is reported, with stderr attached to the warning.
            if (proc.ExitCode != 0)
            {
                string stderr = await proc.StandardError.ReadToEndAsync();
                _logger?.LogWarning(
                    "icacls exited with {Code} for {Path}: {Error}",
                    proc.ExitCode, path, stderr);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogError(ex, "Could not restrict access rights on {Path}", path);
        }
    }
}
