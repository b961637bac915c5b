/*
 * Serves one accounting-period request: it validates year and month, resolves the session's
 * accounting database, reads the grouped third-party rows for that period and reshapes each into a
 * typed line. It then derives the totals and counts from those lines and returns everything in one
 * JSON object whose ok flag tells success apart from a missing company or a read failure.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    /// <summary>
    /// API de reportes de Contabilidad. Toma la empresa contable de la sesión
    /// y devuelve la DIOT del periodo pedido con sus totales.
    /// </summary>
    public partial class ContabilidadReportesController : ControllerBase
    {
        [HttpGet("diot")]
        public async Task<IActionResult> Diot([FromQuery] int anio, [FromQuery] int periodo)
        {
            // Both bounds are inclusive, so 2000 and 2099 pass while 1999 is rejected before any
            // database work.
            if (anio < 2000 || anio > 2099)
                return BadRequest(new { ok = false, error = "Año inválido." });
            // Checking 1–12 here also keeps the later Meses[periodo] lookup within the months the
            // endpoint accepts.
            if (periodo < 1 || periodo > 12)
                return BadRequest(new { ok = false, error = "Mes inválido." });
            try
            {
                var (_, dbName) = await EmpresaContableAsync();
                // A session without a usable database name gets HTTP 200 with ok=false, not an
                // error status, so callers must read the ok flag.
                if (!DbNameOk(dbName))
                    return Ok(new { ok = false, error = "Sesión sin empresa contable activa." });

                var filas = (await DiotDatos.Consultar(InstanceConn(), dbName, anio, periodo))
                    .Select(r =>
                    {
                        // Each cast below is bound at run time, so a missing column or a null in
                        // an int or decimal field throws, and the catch turns that into the 500
                        // reply.
                        dynamic d = r;
                        return new
                        {
                            rfc = (string?)d.rfc ?? "",
                            nombre = (string?)d.nombre ?? "",
                            tipoTercero = (int)d.tipoTercero,
                            tipoTerceroTxt = TipoTerceroTxt((int)d.tipoTercero),
                            tipoOperacion = (int)d.tipoOperacion,
                            tipoOperacionTxt = TipoOperacionTxt((int)d.tipoOperacion),
                            pais = (string?)d.pais ?? "",
                            idFiscal = (string?)d.idFiscal ?? "",
                            bucket = (string?)d.bucket ?? "",
                            movs = (int)d.movs,
                            baseImp = (decimal)d.baseImp,
                            ivaAcreditable = (decimal)d.ivaAcreditable
                        };
                    })
                    .ToList();

                // On a period with no rows both sums are zero.
                var totalBase = filas.Sum(x => x.baseImp);
                var totalIva = filas.Sum(x => x.ivaAcreditable);
                // Suppliers are counted by distinct rfc, so every row whose rfc was null or empty
                // collapses into a single supplier.
                var terceros = filas.Select(x => x.rfc).Distinct().Count();
                // A line counts once if either type is 0, e.g. tipoTercero 4 with tipoOperacion 0.
                var sinClasificar = filas.Count(x => x.tipoTercero == 0 || x.tipoOperacion == 0);

                return Ok(new
                {
                    ok = true,
                    contabDb = dbName,
                    anio,
                    periodo,
                    periodoNombre = Meses[periodo],
                    terceros,
                    renglones = filas.Count,
                    totalBase,
                    totalIva,
                    sinClasificar,
                    lineas = filas
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error leyendo la DIOT del periodo {Anio}-{Periodo}.", anio, periodo);
                return StatusCode(500, new { ok = false, error = "Error al leer la DIOT." });
            }
        }
    }
}
