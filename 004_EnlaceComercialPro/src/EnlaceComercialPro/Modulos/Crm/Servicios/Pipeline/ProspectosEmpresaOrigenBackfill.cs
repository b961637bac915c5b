/*
 * On startup, fills EmpresaOrigenId on prospect rows that have a client link but no origin
 * company, using the company ID from the only configured bridge endpoint. Because it only touches
 * blank values, running it again changes nothing.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    /// <summary>
    /// Una sola instalación atiende un <see cref="BridgePoolRegistry.BridgeEndpoint"/>: rellena <c>EmpresaOrigenId</c>
    /// en filas sin ese valor para poder vincular leads por BEID en esa base.
    /// </summary>
    public static class ProspectosEmpresaOrigenBackfill
    {
        /// <summary>
        /// Runs synchronously and never throws: every outcome, failures included, is reported only
        /// through the optional log callback.
        /// </summary>
        public static void Run(ICrmDbContext crm, BridgePoolRegistry? registry, Action<string>? log)
        {
            try
            {
                var lista = registry?.GetAll();
                // With zero or several endpoints it cannot tell which company owns the old rows,
                // so it does nothing; a null registry counts as zero.
                if (lista == null || lista.Count != 1)
                {
                    log?.Invoke($"[backfill] Omitido: se requiere exactamente 1 empresa con bridge (actual: {lista?.Count ?? 0}).");
                    return;
                }

                var id = lista.First().EmpresaId;
                if (string.IsNullOrWhiteSpace(id))
                {
                    log?.Invoke("[backfill] Omitido: IdEmpresa vacío en appsettings.");
                    return;
                }

                using var conn = crm.OpenConnection();

                // COUNT(*) serves as a guard. Its value is never used beyond the null check.
                var clientes = conn.ExecuteScalar<int?>(
                    "SELECT COUNT(*) FROM dbo.ProspectosCRM WHERE ClienteEmpleadorID IS NOT NULL AND ClienteEmpleadorID <> 0");
                if (!clientes.HasValue)
                {
                    log?.Invoke("[backfill] Omitido: falta columna ClienteEmpleadorID.");
                    return;
                }

                // NULL, empty and all-space values all count as blank, because LTRIM(RTRIM('   '))
                // equals ''. Rows that already carry an origin company are never overwritten.
                var actualizados = conn.Execute(
                    @"UPDATE dbo.ProspectosCRM
                      SET EmpresaOrigenId = @t
                      WHERE ClienteEmpleadorID IS NOT NULL AND ClienteEmpleadorID <> 0
                        AND (EmpresaOrigenId IS NULL OR LTRIM(RTRIM(EmpresaOrigenId)) = '')",
                    new { t = id });

                if (actualizados > 0)
                    log?.Invoke($"[backfill] EmpresaOrigenId rellenado en {actualizados} prospecto(s) (centro '{id}').");
                else
                    log?.Invoke($"[backfill] Sin cambios para el centro '{id}' (todos los prospectos con cliente ya tienen centro o no aplican).");
            }
            catch (Exception ex)
            {
                // Any exception, such as a failed connection or SQL error, is reduced to its
                // message and logged, so startup continues.
                log?.Invoke($"[backfill] Error: {ex.Message}");
            }
        }
    }
}
