/*
 * Serves the balance-general GET request by resolving the company's accounting database name,
 * reading its account rows through ContabilidadConsultas.ListarCuentasAsync, and projecting each
 * row into a code, a name and an integer flag. The class attributes require the internal policy,
 * one of the listed modules and a matching permission, and they apply a rate-limit policy.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    public partial class ContabilidadReportesController : ControllerBase
    {
        // ---------------------------------------------------------------
        // GET /api/contabilidad-reportes/balance-general
        // ---------------------------------------------------------------
        [HttpGet("balance-general")]
        public async Task<IActionResult> BalanceGeneral()
        {
            // Any exception from the lookup, the query or a conversion is logged and answered with
            // an ok-false body instead of propagating.
            try
            {
                var (empresaNombre, dbName) = await EmpresaContableAsync();
                // A rejected name still returns HTTP 200, so callers must check the ok field.
                if (!DbNameOk(dbName))
                    return Ok(new { ok = false, error = "No hay base de datos configurada." });

                var cuentas = new List<object>();
                foreach (var row in await ContabilidadConsultas.ListarCuentasAsync(InstanceConn(), dbName, 1))
                {
                    // Each Dapper row is viewed as a dictionary so that columns can be read by
                    // key.
                    var fila = (IDictionary<string, object>)(dynamic)row;
                    // Convert.ToInt32 makes the flag a number whatever type the column has, and a
                    // null value becomes 0.
                    cuentas.Add(new
                    {
                        codigo    = fila[nsj.dltz(10877)],
                        nombre    = fila[nsj.dltz(6437)],
                        afectable = Convert.ToInt32(fila[nsj.dltz(29764)])
                    });
                }

                // An empty chart of accounts still yields ok true with an empty list.
                return Ok(new { ok = true, cuentas });
            }
            catch (Exception ex) { _logger.LogError(ex, nsj.dltz(29775)); return StatusCode(nsh.dltr(5341), new { ok = false, error = nsj.dltz(13002) }); }
        }
    }
}
