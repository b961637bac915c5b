namespace SynoBex.Services;

using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;

/// <summary>
/// Writes state\<dbname>\currentCompany.json after a database switch so the
/// scheduled bridge has a durable source of truth for the active company.
///
///   - Fail-soft: a failure is logged and returned, never thrown.
///   - Each matching database gets its OWN file under state\<DbName>\.
///
/// Schema (camelCase):
///
///   {
///     "dbName":         "...",
///     "dataSource":     "...",
///     "rfc":            "",
///     "displayName":    "...",
///     "lastSwitchedAt": "ISO-8601 UTC",
///     "switchedBy":     "asistente-bridge-pool",
///     "writerVersion":  "..."
///   }
/// </summary>
public class StateFileSeeder
{
    private readonly ILogger<StateFileSeeder> _logger;

    private const string STATE_ROOT = @"C:\ProgramData\SynoBex_Data\state";

    public StateFileSeeder(ILogger<StateFileSeeder> logger)
    {
        _logger = logger;
    }

    public sealed record SeedOptions(
        string DbName,
        string DataSource,
        string Rfc,
        string DisplayName,
        string SwitchedBy = "asistente-bridge-pool");

    /// <summary>
    /// Ok true carries Path with a null Error. Ok false carries Error with a null Path.
    /// </summary>
    public sealed record SeedResult(bool Ok, string? Path, string? Error);

    /// <summary>
    /// Creates/updates state\<DbName>\currentCompany.json as UTF-8 without BOM
    /// and restricts the folder and the file to Administrators and SYSTEM.
    /// </summary>
    public async Task<SeedResult> SeedAsync(SeedOptions opts)
    {
        try
        {
            // Whitespace-only names are rejected before any directory is touched.
            if (string.IsNullOrWhiteSpace(opts.DbName))
                return new SeedResult(false, null, "DbName vacio");

            // Reject path-separator chars so a manipulated DbName can't escape
            // the state root and write outside it.
            if (!Regex.IsMatch(opts.DbName, "^[A-Za-z0-9._\\-]+$") || opts.DbName.Trim('.').Length == 0)
                return new SeedResult(false, null, "DbName tiene caracteres invalidos (solo A-Z 0-9 . _ -)");

            string dbDir = Path.Combine(STATE_ROOT, opts.DbName);
            string filePath = Path.Combine(dbDir, "currentCompany.json");

            // ensure STATE_ROOT\<dbname>\ exists, recursively.
            Directory.CreateDirectory(dbDir);

            // Apply the DACL for the bridge (BUILTIN\Administrators + NT AUTHORITY\SYSTEM
            // with full access) BEFORE writing the file.
            // Error is logged but NOT fatal: file write still proceeds.
            await IcaclsHardenAsync(dbDir, isDir: true);

            // lastSwitchedAt uses the round-trip "o" format on a UTC time, which gives seven
            // fractional digits and a trailing Z. Null Rfc becomes "" and null DisplayName falls
            // back to DbName.
            var payload = new
            {
                dbName = opts.DbName,
                dataSource = opts.DataSource,
                rfc = opts.Rfc ?? "",
                displayName = opts.DisplayName ?? opts.DbName,
                lastSwitchedAt = DateTime.UtcNow.ToString("o"),
                switchedBy = opts.SwitchedBy,
                writerVersion = "BridgePoolAsistente_" + "1.3.109",
            };

            // Anonymous-type property names are written as declared. They are already camelCase,
            // so no naming policy is set.
            string json = JsonSerializer.Serialize(payload, new JsonSerializerOptions
            {
                WriteIndented = true,
            });

            // WriteAllText replaces any existing file as a whole, so each switch overwrites the
            // previous company. The explicit encoding keeps the BOM out.
            File.WriteAllText(
                filePath,
                json,
                new UTF8Encoding(encoderShouldEmitUTF8Identifier: false));

            // Re-harden the just-written file with the same DACL.
            await IcaclsHardenAsync(filePath, isDir: false);

            _logger?.LogInformation(
                "[StateSeeder] Created {Path} (DbName={Db}, DataSource={Ds})",
                filePath, opts.DbName, opts.DataSource);

            return new SeedResult(true, filePath, null);
        }
        catch (Exception ex)
        {
            _logger?.LogError(ex, "[StateSeeder] SeedAsync fallo para DbName={Db}", opts.DbName);
            return new SeedResult(false, null, ex.Message);
        }
    }

    /// <summary>
    /// Runs icacls to remove inheritance and grant full access to Administrators
    /// and SYSTEM. Idempotent via /grant:r.
    /// Failure is logged but not thrown.
    /// </summary>
    private async Task IcaclsHardenAsync(string path, bool isDir)
    {
        try
        {
            // icacls <path> /inheritance:r /grant:r "*S-1-5-32-544:(OI)(CI)F" /grant:r "*S-1-5-18:(OI)(CI)F"
            // (F) for files; (OI)(CI)F for dirs (Object Inherit + Container Inherit).
            var psi = new ProcessStartInfo
            {
                FileName = "icacls.exe",
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
                CreateNoWindow = true,
            };
            // ArgumentList handles quoting of the wildcard SID correctly.
            string[] args = isDir
                ? new[] { path, "/inheritance:r", "/grant:r", "*S-1-5-32-544:(OI)(CI)F", "/grant:r", "*S-1-5-18:(OI)(CI)F" }
                : new[] { path, "/inheritance:r", "/grant:r", "*S-1-5-32-544:F", "/grant:r", "*S-1-5-18:F" };

            foreach (var a in args) psi.ArgumentList.Add(a);

            // If Process.Start returns null, the throw goes to the catch below and becomes a
            // warning, not a failure of SeedAsync.
            using var proc = Process.Start(psi) ?? throw new InvalidOperationException("icacls.exe no se pudo arrancar");
            // Waiting for icacls to exit means the file is written only after the folder DACL step
            // has finished, whatever its outcome.
            await proc.WaitForExitAsync();

            // A non-zero exit is only logged. The caller carries on and writes or keeps the file
            // either way.
            if (proc.ExitCode != 0)
            {
                string err = await proc.StandardError.ReadToEndAsync();
                _logger?.LogWarning("[StateSeeder] icacls non-zero exit {Code} for {Path}: {Err}", proc.ExitCode, path, err);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogWarning(ex, "[StateSeeder] icacls failed for {Path} (continuando, no-fatal)", path);
        }
    }

    /// <summary>
    /// Convenience: does the file exist for this DbName?
    /// </summary>
    public bool Exists(string dbName)
    {
        // Builds the same path as SeedAsync without the character check, so only the file's
        // existence is reported.
        string p = Path.Combine(STATE_ROOT, dbName, "currentCompany.json");
        return File.Exists(p);
    }
}
