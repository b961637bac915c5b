using DbUp;
using DbUp.Engine;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Bootstrap de schema para ECP con DbUp (registro en consola).
/// </summary>
public static partial class EcpSchemaInstaller
{
    /// <summary>
    /// Ejecuta los scripts SQL embebidos para ECP (recursos en el assembly), excepto los de Crm.
    /// </summary>
    public static InstallResult TryInstall(string connString)
    {
        // Logs are collected so both success and failure results carry them.
        var logs = new List<string>();
        try
        {
            // Creates the database if it does not exist before any script runs.
            EnsureDatabase.For.SqlDatabase(connString);

            // Only resources ending in ".sql" are taken, and the Crm scripts are left out. The
            // ordinal comparison makes the match case-sensitive. Variables are disabled so $name$
            // text inside scripts is left as written.
            var upgrader = DeployChanges.To
                .SqlDatabase(connString)
                .WithScriptsEmbeddedInAssembly(System.Reflection.Assembly.GetExecutingAssembly()!,
                    name => name.EndsWith(".sql", StringComparison.Ordinal) &&
                            !name.StartsWith("EnlaceComercialPro.Scripts.Crm.", StringComparison.Ordinal))
                .WithVariablesDisabled()
                .LogToConsole()
                .Build();

            var result = upgrader.PerformUpgrade();
            if (result.Successful)
            {
                logs.Add("DbUp: esquema ECP verificado/actualizado.");
                foreach (var s in result.Scripts)
                    logs.Add("Ejecutado: " + s.Name);
                // The count covers only the scripts executed in this call.
                return new InstallResult(true, result.Scripts?.Count() ?? 0, null, null, logs);
            }

            // A failure may come without an exception, so a fixed message is used then.
            var err = result.Error?.Message ?? "DbUp PerformUpgrade returned Successful=false sin Error";
            logs.Add("DbUp Error: " + err);
            return new InstallResult(false, 0, err, result.Error, logs);
        }
        catch (Exception dbupEx)
        {
            // Any exception is returned as a failed result instead of being thrown.
            logs.Add("Error critico en DbUp: " + dbupEx.Message);
            return new InstallResult(false, 0, dbupEx.Message, dbupEx, logs);
        }
    }

    /// <summary>
    /// Wrapper backward-compatible que devuelve lista de logs.
    /// </summary>
    public static List<string> Install(string connString) => new(TryInstall(connString).Logs);

    /// <summary>
    /// Resultado tipado del install con razon de fallo.
    /// </summary>
    public sealed record InstallResult(
        bool Ok,
        int ScriptsApplied,
        string? ErrorMessage,
        Exception? Exception,
        IReadOnlyList<string> Logs);
}
