/*
 * Answers JSON requests from the AI-usage page. Resumen reads usage records for a clamped day
 * window from the database resolved for company 1. EmbEstado reports index counts, and EmbReindex
 * runs a bounded reindexing pass. Errors thrown inside each try block are logged and returned as a
 * 500 body with ok=false and a generic message, so details stay in the log. The embedding services
 * are injected per action through [FromServices], not through the constructor.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    // ============================================================================
    // IaUsageController
    // ----------------------------------------------------------------------------
    // Expone el consumo de IA del módulo Estudio (LLM por feature + embeddings).
    //   - GET  /api/ia-usage/resumen → totales, por feature, por proveedor y por
    //     día (N días), para la página UsoIa.cshtml.
    //   - GET  /api/ia-usage/embeddings/estado → estado del índice.
    //   - POST (antiforgery) /api/ia-usage/embeddings/reindex.
    // ============================================================================
    [ApiController]
    [Route("api/ia-usage")]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    public class IaUsageController : ControllerBase
    {
        private readonly ILogger<IaUsageController> _log;
        private readonly IConfiguration _cfg;

        /// <summary>
        /// Only configuration and the logger are held per instance; Resumen uses the configuration
        /// to resolve its connection string on every request.
        /// </summary>
        public IaUsageController(IConfiguration cfg, ILogger<IaUsageController> log)
        {
            _cfg = cfg; _log = log;
        }

        [HttpGet("resumen")]
        public async Task<IActionResult> Resumen([FromQuery] int dias = 30)
        {
            // Bounds the window to 1–365 days: dias=0 becomes 1 and dias=1000 becomes 365, and the
            // clamped value is echoed back in the response.
            dias = Math.Clamp(dias, 1, 365);
            try
            {
                // Usage data is always read from the connection resolved for empresaId 1, whoever
                // the caller is.
                var cs = ConexionHelper.ResolverPorEmpresa(_cfg, empresaId: 1);
                // When the table check returns false, the reply keeps the normal shape with empty
                // totals and arrays, so the page can draw an empty report instead of handling an
                // error.
                if (!await IaUsoDatos.TablaExisteAsync(cs))
                    return Ok(new { ok = true, dias, total = new { llamadas = 0, tokensEntrada = 0, tokensSalida = 0, tokensTotales = 0, costoUsd = 0m, errores = 0 }, porFeature = Array.Empty<object>(), porProveedor = Array.Empty<object>(), porDia = Array.Empty<object>(), recientes = Array.Empty<object>() });

                var r = await IaUsoDatos.ResumenAsync(cs, dias, 0);
                return Ok(new { ok = true, dias, total = r.Total, porFeature = r.PorFeature, porProveedor = r.PorProveedor, porDia = r.PorDia, recientes = r.Recientes });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error resumiendo uso de IA");
                // The client gets a fixed message; the exception itself goes only to the log
                // above.
                return StatusCode(500, new { ok = false, error = "No se pudo completar la operación." });
            }
        }

        [HttpGet("embeddings/estado")]
        public async Task<IActionResult> EmbEstado([FromServices] EmbeddingService emb,
                                                    [FromServices] BridgePoolRegistry pool)
        {
            // With no entries in the pool registry, it answers early with zero counts and
            // sinComercial=true without calling EstadoAsync. This check sits outside the try, so
            // an exception here does not become the JSON 500 body.
            if (!pool.GetAll().Any())
                return Ok(new { ok = true, sinComercial = true, disponible = emb.Disponible, total = 0, indexados = 0, ultima = (DateTime?)null });

            try
            {
                var (total, indexados, ultima) = await emb.EstadoAsync();
                return Ok(new { ok = true, disponible = emb.Disponible, total, indexados, ultima });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error leyendo estado de embeddings");
                return StatusCode(500, new { ok = false, error = "No se pudo completar la operación." });
            }
        }

        /// <summary>
        /// Besides the admin role, this POST requires a valid antiforgery token, so the page must
        /// send one with the request.
        /// </summary>
        [HttpPost("embeddings/reindex")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> EmbReindex([FromServices] EmbeddingService emb, [FromQuery] int max = 500)
        {
            // Returns 409 before any work when the service reports itself unavailable, which the
            // client can tell apart from a 500 failure.
            if (!emb.Disponible)
                return StatusCode(409, new { ok = false, mensaje = "Servicio de embeddings no disponible." });
            try
            {
                // Caps the batch at 5000: max=8000 runs 5000, and the default runs 500. The reply
                // passes through the four counts ReindexarAsync returns.
                var (total, indexados, nuevos, restantes) = await emb.ReindexarAsync(Math.Min(max, 5000));
                return Ok(new { ok = true, total, indexados, nuevos, restantes });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error reindexando embeddings");
                return StatusCode(500, new { ok = false, error = "No se pudo completar la operación." });
            }
        }
    }
}
