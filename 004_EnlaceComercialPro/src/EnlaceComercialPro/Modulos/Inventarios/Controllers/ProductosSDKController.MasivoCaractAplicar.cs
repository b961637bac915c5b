/*
 * Three POST endpoints run a bulk change of product characteristic fields. Preview derives the
 * affected set and caches a ticket holding the request's canonical form and total. Apply rebuilds
 * the same SET and WHERE from the request and passes them to LotesCambioService, together with a
 * callback that checks that ticket. Undo reverts a recorded batch by its id. Preview and apply
 * share only the IMemoryCache entry stored under PrefijoCacheMasivoCaract plus the token, so apply
 * must come after a preview of an identical request and before _masivoTokenTtl expires. Undo takes
 * the idLote that apply returns.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared.Models;

using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Inventarios.Modelos;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public partial class ProductosSDKController : ControllerBase
{
    // ── Cambios masivos de características ──
    // Flujo de 3 endpoints: preview de lo que cambiaría, aplicar persistiendo
    // el lote, y deshacer.

    /// <summary>Prefijo de la clave en caché del ticket del preview masivo.</summary>
    private const string PrefijoCacheMasivoCaract = "productos-sdk:masivo-caract:";

    /// <summary>POST <c>/api/productos-sdk/apply-masivo-caract</c>. Exige el token
    /// del preview: el conjunto se re-deriva al aplicar y se compara contra el
    /// ticket guardado en caché. El lote queda registrado para poder deshacerlo.</summary>
    [HttpPost("apply-masivo-caract")]
    public async Task<IActionResult> ApplyMasivoCaractAsync([FromBody] MasivoCaractReq req)
    {
        try
        {
            // Validation failures throw ArgumentException, which the outer catch turns into a 400.
            ValidarMasivoCaract(req);

            // A missing token is answered as a conflict (409), not a bad request, and no database
            // work happens first.
            if (string.IsNullOrWhiteSpace(req.TokenPreview))
                return StatusCode(StatusCodes.Status409Conflict,
                    new { ok = false, error = "Genera primero la vista previa del cambio masivo." });

            // The canonical form is compared with the cached ticket's Canon, so any edit to the
            // changes or the filter after preview invalidates the token.
            var canon = CanonMasivoCaract(req);
            var usuario = User.Identity?.Name ?? "desconocido";

            // With change tracking inactive the request stops with 428 before any SQL is built.
            if (!await SnapshotService.EsTrackingActivoAsync(_connectionString))
                return StatusCode(StatusCodes.Status428PreconditionRequired,
                    new { ok = false, error = "El registro de cambios no está activo; no se puede aplicar el cambio masivo." });

            // The optional-column flags reach BuildSetCambios exactly as in preview, so both
            // endpoints derive the same SET clause from the same request.
            var (etiquetaDisponible, manualDisponible) = await ColumnasOpcionalesDisponiblesAsync(_connectionString);
            var (setCambios, setParams, camposTocados) = BuildSetCambios(req, etiquetaDisponible, manualDisponible);
            // An empty SET string means none of the requested fields produced a valid change.
            if (string.IsNullOrEmpty(setCambios)) return BadRequest(new { ok = false, error = "No hay cambios válidos para aplicar." });
            var (where, whereArgs) = BuildWhereMasivo(req.Filtro);

            // Trimming keeps the lookup key equal to the key that preview stored under its
            // generated token.
            var tokenPreview = req.TokenPreview.Trim();

            try
            {
                // The first callback supplies the total expected from preview, or null when no
                // matching ticket exists. The second validates the requested values on the
                // service's connection and transaction. The request changes and filter are
                // serialized as JSON for the batch record.
                var ejecutado = await LotesCambioService.EjecutarConLockAsync(
                    _connectionString, setCambios, setParams, camposTocados, where, whereArgs, usuario,
                    JsonSerializer.Serialize(req.Cambios),
                    JsonSerializer.Serialize(req.Filtro),
                    () =>
                    {
                        // The cache is resolved from request services inside the callback, only
                        // when the service invokes it.
                        var cache = HttpContext.RequestServices.GetRequiredService<IMemoryCache>();
                        // Example: a preview made with filter A yields a token, but an apply that
                        // sends filter B with that token has a different canon, so the callback
                        // returns null.
                        return cache.TryGetValue(PrefijoCacheMasivoCaract + tokenPreview, out MasivoPreviewTicket? ticket)
                            && ticket is not null && ticket.Canon == canon
                            ? ticket.Total
                            : null;
                    },
                    (connection, tx) => ValidarValoresCaractAsync(connection, tx, req));

                // Any result not handled in this switch falls through to the success path below.
                switch (ejecutado.Resultado)
                {
                    case ResultadoMasivo.Ocupado:
                        return StatusCode(StatusCodes.Status409Conflict,
                            new { ok = false, error = "Hay otro cambio masivo en curso; intenta de nuevo en unos momentos." });
                    case ResultadoMasivo.TokenInvalido:
                        return StatusCode(StatusCodes.Status409Conflict,
                            new { ok = false, error = "La vista previa expiró o no corresponde a este cambio; vuelve a generarla." });
                    case ResultadoMasivo.ErrorValidacion:
                        return BadRequest(new { ok = false, error = ejecutado.Error });
                    // The service counted a different set than preview did, for example 120
                    // expected and 118 now, so the client must preview again.
                    case ResultadoMasivo.Cambiaron:
                        return StatusCode(StatusCodes.Status409Conflict, new { ok = false, error =
                            $"El conjunto cambió desde la vista previa (esperados {ejecutado.Esperado}, ahora {ejecutado.Ahora}); vuelve a generarla." });
                }

                var afectados = ejecutado.Afectados;
                var idLote = ejecutado.IdLote;
                _logger.LogInformation(
                    "Cambio masivo de características aplicado: lote {IdLote}, usuario {Usuario}, {Afectados} productos, {Campos} campos",
                    idLote, usuario, afectados, req.Cambios.Count);
                // One log entry per requested field, with no old value and the new value annotated
                // with the count. For example, Valor "Rojo" over 40 products is logged as "Rojo
                // (40 productos)", linked to idLote.
                await RegistrarBitacoraProductoAsync("CambioMasivoCaracteristicas", null, null,
                    req.Cambios.Select(c => new BitacoraProductoCambio(c.Campo, null, $"{c.ValorTexto} ({afectados} productos)")).ToList(),
                    idLote);
                return Ok(new { ok = true, mensaje = $"Se actualizaron {afectados} productos (lote {idLote}).", afectados, idLote });
            }
            catch (ArgumentException ex)
            {
                // The inner handlers log the error as a failure while applying, and the outer ones
                // as a failure while preparing.
                return BadRequest(new { ok = false, error = ex.Message });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al aplicar el cambio masivo de características");
                return StatusCode(StatusCodes.Status500InternalServerError,
                    new { ok = false, error = "Error interno." });
            }
        }
        catch (ArgumentException ex)
        {
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al preparar el cambio masivo de características");
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error interno." });
        }
    }

    /// <summary>POST <c>/api/productos-sdk/masivo-caract/preview</c>. Sin efectos
    /// colaterales: devuelve el total del conjunto, los cambios, una muestra y el
    /// token que exige la aplicación.</summary>
    [HttpPost("masivo-caract/preview")]
    public async Task<IActionResult> PreviewMasivoCaractAsync([FromBody] MasivoCaractReq req)
    {
        try
        {
            // The same validation and SET derivation as apply. The parameters are discarded
            // because preview only needs to know whether the SET is empty.
            ValidarMasivoCaract(req);
            var (etiquetaDisponible, manualDisponible) = await ColumnasOpcionalesDisponiblesAsync(_connectionString);
            var (setCambios, _, _) = BuildSetCambios(req, etiquetaDisponible, manualDisponible);
            if (string.IsNullOrEmpty(setCambios))
                return BadRequest(new { ok = false, error = "No hay cambios válidos para previsualizar." });
            var (where, whereArgs) = BuildWhereMasivo(req.Filtro);
            // Only fields known to CamposCaract are named as sample columns, joined with commas.
            var campos = string.Join(", ", req.Cambios
                .Where(c => CamposCaract.ContainsKey(c.Campo))
                .Select(c => c.Campo));

            // The sample size defaults to 50 (MasivoCaractReq) and is clamped to 1..100, so 0 becomes 1 and 500
            // becomes 100. Values are validated with a null transaction, since preview writes
            // nothing.
            var (aviso, total, muestra) = await ObtenerConjunto(
                _connectionString, where, whereArgs, campos,
                Math.Clamp(req.LimitePreview, 1, 100),
                connection => ValidarValoresCaractAsync(connection, null, req));
            // A non-null notice from ObtenerConjunto rejects the preview with a 400.
            if (aviso != null)
                return BadRequest(new { ok = false, error = aviso });

            var canon = CanonMasivoCaract(req);
            // The token is derived from both the canon and the total, so identical requests over a
            // same-sized set produce the same cache key.
            var token = TokenMasivo(canon, total);
            // The ticket is cached even when the total is 0, but the token is returned only when
            // the total is positive, so an empty set cannot be applied from this response.
            HttpContext.RequestServices.GetRequiredService<IMemoryCache>().Set(
                PrefijoCacheMasivoCaract + token,
                new MasivoPreviewTicket { Canon = canon, Total = total },
                _masivoTokenTtl);

            return Ok(new { ok = true, total,
                camposAfectados = req.Cambios.Count, cambios = req.Cambios,
                tokenPreview = total > 0 ? token : null,
                sample = muestra });
        }
        catch (ArgumentException ex)
        {
            return BadRequest(new { ok = false, error = ex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en la vista previa del cambio masivo de características");
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error interno." });
        }
    }
}
