/*
 * Accepts CSP violation reports that browsers post anonymously, parses each body into violations,
 * and logs a warning only for keys not seen before. A static key set, shared by every request for
 * the life of the process, drives both this dedup and the count returned by the internal summary.
 */
using System.Collections.Concurrent;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers;

/// <summary>
/// Recibe violaciones de CSP mandadas por los navegadores.
/// Endpoint público: los browsers manden los reportes sin auth.
/// Solo guardamos en log, no en DB (riesgo de inyectar registros).
/// </summary>
[ApiController]
[AllowAnonymous]
[IgnoreAntiforgeryToken]
[DisableRateLimiting]
public class CspReportController : ControllerBase
{
    private readonly ILogger<CspReportController> _logger;

    // Dedup chico: máx 200 directivas distintas en memoria.
    private static readonly ConcurrentDictionary<string, byte> _seen = new();

    public CspReportController(ILogger<CspReportController> logger)
    {
        _logger = logger;
    }

    [HttpPost("/api/csp-report")]
    public async Task<IActionResult> Report()
    {
        try
        {
            using var reader = new StreamReader(Request.Body);
            var body = await reader.ReadToEndAsync();
            if (string.IsNullOrWhiteSpace(body)) return NoContent();

            using var doc = JsonDocument.Parse(body);
            var violaciones = ReglasReporteCsp.ViolacionesDeScript(doc.RootElement);
            foreach (var v in violaciones)
            {
                // Once 200 keys are stored, this and any later violations are dropped without
                // logging.
                if (_seen.Count >= 200) break;
                // TryAdd fails for a key already present, so each key is logged once.
                if (!_seen.TryAdd(v.Clave, 0)) continue;

                var (blocked, docTrunc) = ReglasReporteCsp.ParaLog(v);
                _logger.LogWarning(
                    "[CSP] {Directive} doc={Doc} archivo={File}:{Line}:{Col} blocked={Blocked}",
                    v.Directiva, docTrunc, v.Archivo, v.Linea, v.Columna, blocked);
            }
        }
        catch { /* No queremos romper el browser */ }

        // Empty bodies and swallowed failures also end here with 204.
        return NoContent();
    }

    /// <summary>Resumen de violaciones únicas desde que arrancó (memoria).</summary>
    [HttpGet("/api/csp-report/resumen")]
    [Authorize(Policy = "Interno")]
    public IActionResult Resumen()
    {
        // cap repeats the literal 200 checked in Report.
        return Ok(new { distintas = _seen.Count, cap = 200 });
    }
}
