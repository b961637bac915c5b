using System.Reflection;
using Dapper;
using DbUp;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm;

/// <summary>
/// Migrador DbUp para el módulo CRM dentro de EnlaceComercialPro.
///  • Scripts embebidos bajo <c>Scripts/Crm/*.sql</c> con prefijo
///    <c>EnlaceComercialPro.Scripts.Crm.</c> (ver .csproj).
///  • <c>SchemaVersions</c> journal en la BD CRM existente (o recién creada).
///  • Antes de aplicar migra el journal del proyecto partner CRM-standalone
///    (naming <c>EnlaceCRM.Scripts.*</c>) al naming ECP para permitir
///    convivencia sin re-aplicar los scripts ya aplicados via el standalone.
///  • Crea la BD vía <c>EnsureDatabase.For</c> si no existe y los permisos del
///    SQL login lo permiten.
/// </summary>
public static class CrmDbBootstrap
{
    /// <summary>
    /// Garantiza que la BD CRM existe y aplica DbUp migrations.
    /// No-op si <see cref="ICrmDbContext.ConnectionString"/> está vacío (entorno
    /// sin CRM — p.ej. dev local con otra base de datos por defecto).
    /// </summary>
    public static void EnsureAndMigrate(ICrmDbContext crmDb, Action<string> log)
    {
        string connStr;
        try
        {
            connStr = crmDb.ConnectionString;
        }
        catch (InvalidOperationException)
        {
            connStr = string.Empty;
        }
        if (string.IsNullOrWhiteSpace(connStr))
        {
            log("⚠ Módulo CRM: ConexionZALSAZO no configurada — skip de migraciones.");
            return;
        }

        // Creates the catalog if it is missing. This must come before the journal rename, which
        // opens a connection to that catalog.
        EnsureDatabase.For.SqlDatabase(connStr);

        // ── Migra el journal del CRM standalone (EnlaceCRM.Scripts.*) ────────────
        // Si la BD CRM ya fue migrada por el proyecto partner CRM-standalone, los
        // scripts están registrados como EnlaceCRM.Scripts.* en SchemaVersions.
        // Aquí los convertimos al prefijo ECP para que DbUp reconozca que ya están
        // aplicados y no intente re-ejecutarlos. Es idempotente: si ya están en
        // formato ECP, el UPDATE no afecta ninguna fila.
        try
        {
            using var mc = new SqlConnection(connStr);
            mc.Open();
            using var mcmd = mc.CreateCommand();
            // For example, 'EnlaceCRM.Scripts.0001_X.sql' becomes
            // 'EnlaceComercialPro.Scripts.Crm.0001_X.sql'. Without this rename, DbUp would treat
            // already-applied scripts as new and run them again.
            mcmd.CommandText = @"
                    IF OBJECT_ID('SchemaVersions','U') IS NOT NULL
                    BEGIN
                        UPDATE SchemaVersions
                           SET ScriptName = REPLACE(ScriptName,
                                            'EnlaceCRM.Scripts.',
                                            'EnlaceComercialPro.Scripts.Crm.')
                         WHERE ScriptName LIKE 'EnlaceCRM.Scripts.%';
                    END;";
            int migrated = mcmd.ExecuteNonQuery();
            if (migrated > 0)
                log($"   Renombrados {migrated} registros del journal CRM-standalone → ECP.");
        }
        catch (Exception ex)
        {
            // A failed rename only logs; the upgrade still runs.
            log($"   (Aviso) Migración del journal omitida: {ex.Message}");
        }

        var asm = Assembly.GetExecutingAssembly();

        var upgrader = DeployChanges.To
            .SqlDatabase(connStr)
            .WithScriptsEmbeddedInAssembly(asm, n =>
                n.StartsWith("EnlaceComercialPro.Scripts.Crm.", StringComparison.Ordinal)
             && n.EndsWith(".sql", StringComparison.Ordinal))
            .WithVariablesDisabled()
            .LogToConsole()
            .Build();

        // This count is informational only. It checks the prefix but not the .sql suffix, so it
        // can differ from what DbUp runs.
        int found = asm.GetManifestResourceNames()
                       .Count(n => n.StartsWith("EnlaceComercialPro.Scripts.Crm.", StringComparison.Ordinal));
        log($"Módulo CRM: {found} scripts disponibles. Aplicando contra BD '{crmDb.DatabaseName}'…");

        var res = upgrader.PerformUpgrade();
        if (res.Successful)
        {
            // Counts only scripts run in this call; earlier ones are already in SchemaVersions.
            int applied = res.Scripts.Count();
            if (applied == 0)
                log($"✅ Módulo CRM: BD '{crmDb.DatabaseName}' ya estaba al día.");
            else
                log($"✅ Módulo CRM: {applied} scripts aplicados a BD '{crmDb.DatabaseName}'.");
        }
        else
        {
            // A failed upgrade is logged, not thrown; the caller continues normally.
            log($"❌ Módulo CRM: fallo en migración → {res.Error?.Message}");
        }
    }
}
