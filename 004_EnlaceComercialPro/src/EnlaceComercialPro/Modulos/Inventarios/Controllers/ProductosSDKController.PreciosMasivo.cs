/*
 * Exposes the catalogue and pricing endpoints for the ERP SDK. A bulk price change is a two-call
 * protocol. The preview builds the WHERE filters and the write expression from the request and
 * counts the matching products. It caches a ticket holding the canonical request string and that
 * count under a token computed from both, then returns the token. The execute call rebuilds the
 * same filters and canonical string from its own request and passes the trimmed token to the
 * repository as a consume callback. The read endpoints first resolve the user's warehouse scope
 * into a level and an id list, then query the repository.
 * Its ScopeDepotsAsync stands in ProductosSDKController.Ayudas.cs (read through SucursalesAutorizadas).
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared.Logging;
using SynoBex.Modulos.Inventarios.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    /// <summary>
    /// API: catálogo y precios para integración con el SDK del ERP.
    /// </summary>
    public partial class ProductosSDKController : ControllerBase
    {
        /// <summary>
        /// Ejecuta el masivo CON confirmación. Exige el token emitido por el PREVIEW
        /// (mismo filtro + campo/operación/valor); el token se consume dentro de la ejecución atómica.
        /// Terminales: HTTP 200 ok:true+afectados+idLote (éxito); HTTP 409 ok:false
        /// (TOKEN_INVALIDO|MASIVO_OCUPADO|CAMBIARON — re-previsualizar); HTTP 400 entrada inválida.
        /// </summary>
        [HttpPost("precios/masivo")]
        public async Task<IActionResult> PreciosMasivo([FromBody] MasivoPreciosReq req)
        {
            // The outer handler turns argument errors from validation or the filter builders into
            // 400 and anything else into a logged 500.
            try
            {
                // Validation runs before the token check, so a malformed formula yields 400 even
                // when the token is missing.
                ValidarMasivo(req);

                // Token ausente ⇒ rechazado sin tocar DB.
                if (string.IsNullOrWhiteSpace(req.TokenPreview))
                    return StatusCode(409, new { ok = false, error = "TOKEN_INVALIDO" });

                // Filtro WHERE — calcular UNA vez.
                var (scope, ordParams) = BuildWhereMasivo(req.Filtro);
                // The field name and the valid-row filter are built the same way as in the
                // preview, so both calls target the same rows.
                var campo = ValidarCampo(req.Campo);
                var whereValido = BuildWhereValido(req, scope);

                // The write expression is built from the request alone, so an identical request
                // produces the same expression in both calls.
                var exprEscrita = BuildExprEscrita(req);

                // Canon DERIVADO de la petición (mismo filtro+campo+operación+valor que el preview).
                var canon = CanonMasivo(req);

                // Unauthenticated callers are recorded in the audit data and the log under a fixed
                // fallback name.
                var usuario = User.Identity?.Name ?? "desconocido";
                // Surrounding whitespace sent by the client is stripped before the token reaches
                // the consume callback.
                var tokenPreview = req.TokenPreview.Trim();

                // The inner handler covers serialization and the repository call and maps their
                // errors the same way as the outer one.
                try
                {
                    // The filter goes to the repository as JSON next to the user and the
                    // lower-cased operation; a null operation becomes an empty string.
                    var criterioJson = JsonSerializer.Serialize(req.Filtro);

                    // Lock → consumo del token → re-verificar → UPDATE → bitácora (atómico, todo-o-nada).
                    var res = await SdkProductosRepository.EjecutarMasivoAtomicoAsync(
                        _connectionString, campo, whereValido, exprEscrita,
                        ordParams, req.Valor, usuario, (req.Operacion ?? "").ToLowerInvariant(), criterioJson,
                        () => TryConsumirTokenMasivo(tokenPreview, canon));

                    // Every non-success result maps to 409 so the client knows to preview again,
                    // whichever of the three results it is.
                    if (res.Resultado == ResultadoMasivo.Ocupado)
                        return StatusCode(409, new { ok = false, error = "MASIVO_OCUPADO" });
                    if (res.Resultado == ResultadoMasivo.TokenInvalido)
                        return StatusCode(409, new { ok = false, error = "TOKEN_INVALIDO" });
                    // This result carries both the expected count and the current count. For
                    // example, with 100 expected and 97 now, the message reads "CAMBIARON: 100 vs
                    // 97".
                    if (res.Resultado == ResultadoMasivo.Cambiaron)
                        return StatusCode(409, new { ok = false, error = $"CAMBIARON: {res.Esperado} vs {res.Ahora} — re-previsualiza" });

                    // The batch id, user, field, operation, value and affected count are logged
                    // only after a successful run.
                    _logger.LogInformation("[PRECIOS MASIVO] lote {IdLote} | {Usuario} | {Campo} {Op} {Valor} | {Afectados} productos",
                        res.IdLote, usuario, campo, req.Operacion, req.Valor, res.Afectados);
                    return Ok(new { ok = true, mensaje = $"{res.Afectados} productos actualizados (lote #{res.IdLote})", afectados = res.Afectados, idLote = res.IdLote });
                }
                catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
                catch (Exception ex) { _logger.LogError(ex, "[PRECIOS MASIVO] Error ejecutando");
                    return StatusCode(500, new { ok = false, error = "Error interno" }); }
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
            catch (Exception ex) { _logger.LogError(ex, "[PRECIOS MASIVO] Error");
                return StatusCode(500, new { ok = false, error = "Error interno" }); }
        }

        /// <summary>
        /// Vista PREVIA del masivo (solo lectura; NO modifica nada). Calcula afectados y emite un
        /// token que el <c>/precios/masivo</c> exige para ejecutar.
        /// </summary>
        [HttpPost("precios/masivo/preview")]
        public async Task<IActionResult> PreciosMasivoPreview([FromBody] MasivoPreciosReq req)
        {
            try
            {
                // Validation runs first, so an invalid formula returns 400 before any query runs.
                ValidarMasivo(req); // Fórmula inválida ⇒ 400.

                // The filter clause is passed on its own as well as inside the valid-row clause,
                // which lets the repository return two counts.
                var (whereFiltro, ordParams) = BuildWhereMasivo(req.Filtro);
                var campo = ValidarCampo(req.Campo);
                var whereValido = BuildWhereValido(req, whereFiltro);

                // The sample size passes through ClampLimite with the bounds 1 and 25 before it
                // reaches the repository.
                var (prev, total, muestra) = await SdkProductosRepository.PreviewMasivoAsync(
                    _connectionString, whereFiltro, whereValido, campo, BuildExprEscrita(req),
                    ordParams, req.Valor, ClampLimite(req.LimitePreview, 1, 25));

                // Emitir token con el MISMO canon (campo/operación/valor/filtro) que el execute consume.
                var canonEmit = CanonMasivo(req);
                // The token is computed from the canonical string and the counted total, so two
                // previews of the same request with different totals get different tokens.
                var tokenEmit = TokenMasivo(canonEmit, total);
                // The ticket keeps the canonical string and the total under the prefixed token for
                // the configured lifetime, where the execute callback can look it up.
                HttpContext.RequestServices.GetRequiredService<IMemoryCache>().Set(
                    CachePrefijo + tokenEmit,
                    new MasivoPreviewTicket { Canon = canonEmit, Total = total },
                    _masivoTokenTtl);

                // The excluded count is floored at zero: with prev 120 and total 100 it is 20.
                // When total is 0 no token is returned, so the client has nothing to execute.
                return Ok(new
                {
                    ok = true, total, excluidos = Math.Max(0, prev - total), campo, operacion = req.Operacion, valor = req.Valor,
                    tokenPreview = total > 0 ? tokenEmit : null, sample = muestra
                });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, error = ex.Message }); }
            catch (Exception ex) { _logger.LogError(ex, "[PRECIOS MASIVO PREVIEW] Error");
                return BadRequest(new { ok = false, error = "Error interno" }); }
        }

        [HttpGet("listas-precios")]
        public async Task<IActionResult> ListasPrecios()
        {
            try
            {
                return Ok(await SdkProductosRepository.ListarListasPreciosAsync(_connectionString, 4));
            }
            catch (Exception ex)
            {
                // Failures here go through the HttpContext error recorder with a module name and a
                // message, not through the logger.
                this.HttpContext.InsertarRegistroError(ex, "ProductosSDK", "Error listando listas de precios");
                return StatusCode(500, new { error = "Error interno" });
            }
        }

        /// <summary>Detalle de un producto (padre y variantes) dentro del alcance de bodegas del usuario.</summary>
        [HttpPost("producto/{id:long}")]
        public async Task<IActionResult> Producto(long id)
        {
            try
            {
                // The warehouse scope is resolved before the query, so the parent and variants are
                // read within the user's warehouses.
                var (nivel, ids) = await ScopeDepotsAsync();
                var (padre, variantes) = await SdkProductosRepository.DetalleProductoAsync(_connectionString, id, nivel, ids);
                return Ok(new { ok = true, padre, variantes });
            }
            catch (Exception ex)
            {
                this.HttpContext.InsertarRegistroError(ex, "ProductosSDK", "Error consultando el detalle del producto");
                return StatusCode(500, new { ok = false, error = "Error interno" });
            }
        }

        /// <summary>Una familia (endpoint del SDK).</summary>
        [HttpPost("producto/{id:long}/familia")]
        public async Task<IActionResult> ProductoFamilia(long id)
        {
            try
            {
                // Like the other product endpoints, this one resolves the warehouse scope first.
                var (nivel, ids) = await ScopeDepotsAsync();
                var rows = await SdkProductosRepository.FamiliaAsync(_connectionString, id, nivel, ids);
                return Ok(new { ok = true, items = rows });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[PRODUCTOS SDK] Error consultando familia de {Id}", id);
                return StatusCode(500, new { ok = false, error = "Error consultando la familia del producto" });
            }
        }

        [HttpPost("producto/{id:long}/familia-disponibles")]
        public async Task<IActionResult> ProductoDisponibles(long id, [FromQuery] bool disponibles)
        {
            try
            {
                (int nivel, List<int> ids) = await ScopeDepotsAsync();
                // When the query parameter is absent, `disponibles` binds to false, so the full
                // scoped family is returned.
                var rows = disponibles
                    ? await SdkProductosRepository.FamiliaDisponiblesAsync(_connectionString, id, nivel, ids)
                    : await SdkProductosRepository.FamiliaAsync(_connectionString, id, nivel, ids);
                return Ok(new { ok = true, items = rows });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[FAMILIA SDK] Error consultando disponibles de {Id}", id);
                return StatusCode(500,
                    new { ok = false, error = "Error consultando productos disponibles" });
            }
        }
    }
}
