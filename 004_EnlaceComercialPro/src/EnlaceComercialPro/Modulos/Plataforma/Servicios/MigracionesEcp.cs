/*
 * Creates the database if it is missing and runs the .sql scripts embedded in this assembly
 * through DbUp. It returns text lines for display instead of throwing. Scripts whose names begin
 * with the EnlaceComercialPro.Scripts.Seguridad. prefix are left out of this run.
 */
using System.Reflection;
using DbUp;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public static class MigracionesEcp
    {
        public static List<string> InstalarTablasYRetornarLogs(string connString)
        {
            var logs = new List<string>();
            try
            {
                EnsureDatabase.For.SqlDatabase(connString);
                var upgrader = DeployChanges.To
                    .SqlDatabase(connString)
                    .WithScriptsEmbeddedInAssembly(typeof(MigracionesEcp).Assembly, 
                                                   name => name.EndsWith(".sql", StringComparison.Ordinal) && 
                                                           !name.StartsWith("EnlaceComercialPro.Scripts.Seguridad.", StringComparison.Ordinal))
                    .LogScriptOutput()
                    .Build();

                // DbUp's journal table records scripts already applied, so only new ones run and
                // result.Scripts lists just those.
                var result = upgrader.PerformUpgrade();
                if (result.Successful)
                {
                    logs.Add("Migraciones ECP aplicadas.");
                    foreach (var s in result.Scripts) logs.Add($"OK -> {s.Name}");
                }
                else
                {
                    // On failure the list holds only this line, not the scripts that succeeded
                    // earlier in the same run.
                    logs.Add($"[Error] Migraciones ECP: {result.Error.Message}");
                }
            }
            catch (Exception ex)
            {
                // Catches exceptions from EnsureDatabase or the builder, for example when the
                // server cannot be reached.
                logs.Add($"[Excepción] Migraciones ECP: {ex.Message}");
            }
            return logs;
        }
    }
}
