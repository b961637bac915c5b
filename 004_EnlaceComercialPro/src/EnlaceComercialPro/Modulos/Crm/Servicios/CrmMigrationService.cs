/*
 * Brings the CRM database up to date at startup by running DbUp on the embedded scripts whose
 * resource names start with the CRM Sql namespace. When there is no connection string it logs a
 * message and stops, and otherwise it makes sure the database exists before the upgrade. The
 * second Aplicar does the work and returns success, the number of scripts run and the error text,
 * and the first overload discards that result.
 */
using EnlaceComercialPro.Services.Crm;
using System.Reflection;
using DbUp;
using DbUp.Engine;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// Ensures the CRM database exists and applies SQL migrations
/// from recursos embebidos (Sql/*.sql).
/// </summary>
internal static class CrmMigrationService
{
    public static void Aplicar(ICrmDbContext crmDb, Action<string> log)
    {
        string conn = crmDb.ConnectionString;
        if (string.IsNullOrWhiteSpace(conn))
        {
            log("No hay ConnectionString SQL para CRM en appsettings (Sql:CrmConnectionString o Sql:ConnectionString). Omitiendo migraciones.");
            return;
        }
        // DatabaseName is passed separately because it is the name used in the log messages and in
        // the explicit CREATE DATABASE check.
        Aplicar(conn, crmDb.DatabaseName, log);
    }

    /// <summary>
    /// Versión parametrizable por cadena de conexión y nombre de BD CRM.
    /// </summary>
    public static (bool Successful, int ScriptsApplied, string? Error) Aplicar(
        string connectionString, string dbName, Action<string> log)
    {
        if (string.IsNullOrWhiteSpace(connectionString))
        {
            log("No hay ConnectionString SQL para CRM (Sql:CrmConnectionString/Sql:ConnectionString). Omitiendo migraciones.");
            return (false, 0, "ConnectionString vacía");
        }

        try
        {
            // Ensure database exists
            EnsureDatabase.For.SqlDatabase(connectionString);
            using SqlConnection cn = new SqlConnection(connectionString);
            cn.Open();
            using SqlCommand cmd = cn.CreateCommand();
            // Doubling quotes inside the N'' literal and closing brackets inside [] keeps a name
            // such as O'Brien]X as one literal and one identifier.
            cmd.CommandText = "IF DB_ID(N'" + dbName.Replace("'", "''") + "') IS NULL CREATE DATABASE [" + dbName.Replace("]", "]]") + "];";
            int n = cmd.ExecuteNonQuery();
            if (n > 0) log("CRM: se creó la base de datos " + n + ".");
        }
        catch (Exception ex)
        {
            // Errors here are only logged, so an unreachable server still reaches PerformUpgrade
            // below, and that call's own failure is what gets returned.
            log("No se pudo crear/verificar la BD CRM: " + ex.Message);
            // continuamos: UpgradeEngine intentará la conexión a la BD destino
        }

        Assembly asm = Assembly.GetExecutingAssembly();
        UpgradeEngine uec = DeployChanges.To
            .SqlDatabase(connectionString)
            .WithScriptsEmbeddedInAssembly(asm, name => name.StartsWith("EnlaceComercialPro.Modulos.Crm.Sql.", StringComparison.Ordinal) && name.EndsWith(".sql", StringComparison.Ordinal))
            .LogToConsole()
            .Build();

        int total = asm.GetManifestResourceNames().Count(n => n.StartsWith("EnlaceComercialPro.Modulos.Crm.Sql.", StringComparison.Ordinal));
        log("CRM: aplicando migraciones (" + total + " script(s) embebido(s)) en " + dbName + "…");

        // DbUp runs only the scripts not yet recorded in its journal table in the target database,
        // so a repeat start finds nothing new and reports zero applied.
        var result = uec.PerformUpgrade();
        if (result.Successful)
        {
            int aplicados = result.Scripts.Count();
            if (aplicados == 0)
                log("CRM: " + dbName + " ya estaba al día (sin scripts nuevos).");
            else
                log("CRM: " + aplicados + " script(s) aplicado(s) en " + dbName + ".");
            return (true, aplicados, null);
        }

        log("CRM: error en migraciones: " + result.Error?.Message);
        return (false, 0, result.Error?.Message);
    }
}
