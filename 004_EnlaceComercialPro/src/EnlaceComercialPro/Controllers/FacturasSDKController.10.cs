using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using System.Text.Json;
using Microsoft.Extensions.Logging;
using Microsoft.AspNetCore.Authorization;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services.Sdk;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Helpers;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        [HttpPost("contabilidad/resync-batch")]
        public async Task<IActionResult> ContabilidadResyncBatch([FromQuery] int limit = 100)
        {
            // The first 8 hex characters of a new GUID tag every log line of this batch.
            var cid = Guid.NewGuid().ToString("N")[..8];
            // Out-of-range values fall back to 100 rather than clamping, so limit=5000 runs 100
            // entries.
            if (limit <= 0 || limit > 1000) limit = 100;
            int exitos = 0, fallos = 0;
            var detalles = new List<object>();

            try
            {
                using var db = new SqlConnection(_connectionString);
                await db.OpenAsync();

                // ToList closes the reader before the loop reuses the same connection for each
                // entry.
                var ids = (await db.QueryAsync<long>(@"
                    SELECT TOP (@lim) PolizaID
                    FROM accPoliza WITH(NOLOCK)
                    WHERE SynchronizedOn IS NULL AND DeletedOn IS NULL
                    ORDER BY PolizaID ASC", new { lim = limit })).ToList();

                _logger.LogInformation("[{Cid}] resync-batch arrancando {N} polizas", cid, ids.Count);

                foreach (var pid in ids)
                {
                    var r = await ResyncPolizaInternalAsync(db, pid, cid);
                    if (r.success) exitos++; else fallos++;
                    detalles.Add(r);
                }

                _logger.LogInformation("[{Cid}] resync-batch fin: {Ok} ok, {Fail} fallos", cid, exitos, fallos);
                return Ok(new { success = true, total = ids.Count, exitos, fallos, detalles });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[{Cid}] resync-batch fallo", cid);
                // The counts and details cover only the entries finished before the exception.
                return StatusCode(500, new { success = false, message = ex.Message, exitos, fallos, detalles });
            }
        }
    }
}
