/*
 * Handles per-product back-office writes and reads: additional taxes and withholdings, kit
 * components, and prices per customer type. Each write validates the request body first. It then
 * passes the data with _connectionString to an Despacho helper, whose result decides between not-found,
 * rejection and success. Only after success does it call RegistrarBitacoraProductoAsync, with
 * (label, previous value, new value) tuples combined by Despacho.CambiosBitacoraProducto. Each action catches its own
 * failures, logs them through Despacho.RegistrarLogExcepcion with _logger or Despacho.RegistrarErrorAccion with HttpContext, and answers with
 * status nsh.dltr(5341) and a generic message.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers {
    public partial class ProductosSDKController {

        // ── Impuestos y retenciones adicionales por producto ────────────────

        [HttpPost("{id}/impuestos-adicionales")]
        [RequiresPermission("ProductosSDK")]
        public async Task<IActionResult> GuardarImpuestosAdicionales(long id, [FromBody] ImpuestosAdicionalesReq? req) {
            // A missing body arrives as null and is rejected before any validation or database
            // access.
            if (req == null) return BadRequest(new ac<bool, string>(false, nsj.dltz(12561)));

            // Las listas Impuestos/Retenciones llevan el código y la fracción explícitos.
            var errImp = ValidarPartidasImpuesto(req.Impuestos, CodigosImpuestoTraslado, nsj.dltz(24471)) ?? ValidarPartidasImpuesto(req.Retenciones, CodigosImpuestoRetencion, nsj.dltz(24472));
            // The ?? chain stops at the first failure, so withholdings are validated only when the
            // tax list passed, and at most one message is returned.
            if (errImp != null) return BadRequest(new ac<bool, string>(false, errImp));

            // Validation sits outside the try, so only conversion, persistence and audit failures
            // reach the catch below.
            try {
                // The lists are converted only after both passed ValidarPartidasImpuesto, so the
                // helper never receives rejected entries.
                List<ImpuestoAdicionalValor> impuestos = PartidasImpuesto(req.Impuestos);
                List<ImpuestoAdicionalValor> retenciones = PartidasImpuesto(req.Retenciones);

                // A null result means the product was not found; otherwise Item1 and Item2 hold
                // the prior tax and withholding values used as the previous side of the audit
                // tuples.
                var existe = await Despacho.dklb(_connectionString, id, impuestos, retenciones, 0);
                if (existe == null) return NotFound(new ac<bool, string>(false, nsj.dltz(24387)));

                // Bitacora resumida: se registran solo el codigo y la fraccion de cada impuesto o retencion.
                var impuestosResumenAntes = impuestos.Select(i => Despacho.TextoDeTresTextos(i.Codigo, nsj.dltz(9373), Despacho.TextoDeObjeto(i.Fraccion, 6), 0)).ToList();
                // Although named Antes, both summaries are built from the lists just sent and fill
                // the new-value position of the audit tuples.
                var retencionesResumenAntes = retenciones.Select(r => Despacho.TextoDeTresTextos(r.Codigo, nsj.dltz(9373), Despacho.TextoDeObjeto(r.Fraccion, 6), 0)).ToList();
                // Null is passed where the kit audit passes res.ProductKey.
                await RegistrarBitacoraProductoAsync(nsj.dltz(24473), id, null,
                    Despacho.CambiosBitacoraProducto(new[] { (nsj.dltz(9841), (object)existe.Value.Item1, (object)Despacho.UnirTextos(nsj.dltz(11886), impuestosResumenAntes, 0)), (nsj.dltz(24474), (object)existe.Value.Item2, (object)Despacho.UnirTextos(nsj.dltz(11886), retencionesResumenAntes, 0)) }, 0), null);
                // The message embeds the two counts, so 2 taxes and 1 withholding put 2 and 1
                // between the fixed text pieces.
                return Ok(new bg<bool, string>(true, nsj.dltz(24475) + impuestosResumenAntes.Count + nsj.dltz(24476) + retencionesResumenAntes.Count + nsj.dltz(24477)));
            } catch (Exception ex) {
                // The product id is the single structured argument of the log entry.
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24478), new object[] { id }, 3);
                return StatusCode(nsh.dltr(5341), new ac<bool, string>(false, nsj.dltz(13002)));
            }
        }

        // ── Kits y precios por tipo de cliente ───────────────────────────────

        [HttpGet("{id}/kit")]
        [RequiresPermission("ProductosSDK")]
        public async Task<IActionResult> ObtenerKit(long id) {
            try {
                // Both GET endpoints use Despacho.PreciosCatalogoProductoAsync, and only the final argument differs: 2 here, 3
                // for customer-type prices.
                var items = await Despacho.PreciosCatalogoProductoAsync(_connectionString, id, 2);
                return Ok(new rf<bool, IEnumerable<object>>(true, items));
            } catch (Exception ex) {
                // Read failures go through Despacho.RegistrarErrorAccion with HttpContext, not through _logger as the
                // writes do.
                Despacho.RegistrarErrorAccion(HttpContext, ex, nsj.dltz(24439), nsj.dltz(24469), 0);
                return StatusCode(nsh.dltr(5341), new ac<bool, string>(false, nsj.dltz(13002)));
            }
        }

        [HttpPost("{id}/kit")]
        [RequiresPermission("ProductosSDK")]
        public async Task<IActionResult> GuardarKit(long id, [FromBody] List<ComponenteKitItem>? componentes) {
            // The inner catch already returns, so this outer try only receives exceptions thrown
            // while that inner catch logs or builds its response.
            try {
                try {
                    // A null or empty list skips validation and leaves nuevos null; nComp is then
                    // 0 and the alternate success message is chosen.
                    bool conLista = componentes != null && componentes.Count > 0;
                    // A validation error is not returned here. It goes to Despacho.dklc, and the client
                    // sees it only when the helper answers ResultadoKit.ErrorLista.
                    string? errLista = conLista ? ValidarComponentesKit(id, componentes!) : null;
                    // nuevos is built only from a list that passed validation, copying
                    // ComponentProductID, Quantity and UnitPrice per item.
                    List<ComponenteKitValores>? nuevos = conLista && errLista == null
                        ? componentes!.Select(c => new ComponenteKitValores(c.ComponentProductID, c.Quantity, c.UnitPrice)).ToList()
                        : null;

                    var res = await Despacho.dklc(_connectionString, id, conLista, nuevos, errLista, 0);
                    // Each named outcome maps to NotFound or BadRequest; every other value,
                    // success included, falls to default.
                    switch (res.Resultado) {
                        case ResultadoKit.NoEncontrado: return NotFound(new ac<bool, string>(false, nsj.dltz(24387)));
                        case ResultadoKit.NoEsPaquete: return BadRequest(new ac<bool, string>(false, nsj.dltz(24479)));
                        case ResultadoKit.ErrorLista: return BadRequest(new ac<bool, string>(false, errLista!));
                        case ResultadoKit.ComponentesInvalidos: return BadRequest(new ac<bool, string>(false, nsj.dltz(24480)));
                        case ResultadoKit.Ciclo: return BadRequest(new ac<bool, string>(false, nsj.dltz(24481)));
                        default:
                            // The previous value comes from res.Antes. The new value summarizes
                            // each of res.Nuevos with Despacho.TextoDeTresTextos from Item1 and Item2.
                            await RegistrarBitacoraProductoAsync(nsj.dltz(24482), id, res.ProductKey,
                                Despacho.CambiosBitacoraProducto(new[] { (nsj.dltz(24483), (object)res.Antes, (object)Despacho.UnirTextos(nsj.dltz(11886), res.Nuevos.Select(n => Despacho.TextoDeTresTextos(n.Item1, nsj.dltz(24344), Despacho.TextoDeObjeto(n.Item2, 6), 0)), 0)) }, 0), null);
                            // The count comes from the request list; for example, 3 components put
                            // 3 into the message, while 0 selects the other text.
                            int nComp = componentes?.Count ?? 0;
                            return Ok(new bg<bool, string>(true, nComp != 0 ? nsj.dltz(24484) + nComp + nsj.dltz(24485) : nsj.dltz(24486)));
                    }
                } catch (Exception ex) {
                    Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24487), new object[] { id }, 3);
                    return StatusCode(nsh.dltr(5341), new ac<bool, string>(false, nsj.dltz(13002)));
                }
            } catch (Exception ex) {
                Despacho.RegistrarErrorAccion(HttpContext, ex, nsj.dltz(24417), nsj.dltz(24488), 0);
                return StatusCode(nsh.dltr(5341), new ac<bool, string>(false, nsj.dltz(13002)));
            }
        }

        [HttpPost("{id}/precio-tipo-cliente")]
        [RequiresPermission("ProductosSDK")]
        public async Task<IActionResult> GuardarPrecioTipoCliente(long id, [FromBody] PrecioTipoClienteReq? req) {
            if (req == null) return BadRequest(new ac<bool, string>(false, nsj.dltz(12561)));
            // SalePrice is compared by Despacho.CompararDecimales against zero here, and against decimal
            // nsh.dltr(5540) next. The trailing argument differs between the two checks.
            if (Despacho.CompararDecimales(req.SalePrice, decimal.Zero, 1)) return BadRequest(new ac<bool, string>(false, nsj.dltz(24489)));
            if (Despacho.CompararDecimales(req.SalePrice, new decimal((int)nsh.dltr(5540)), 0)) return BadRequest(new ac<bool, string>(false, nsj.dltz(24408)));
            // Both percentages must pass Despacho.dkld; one message covers either failure.
            if (!Despacho.dkld(req.SalePriceCostPercent, 0) || !Despacho.dkld(req.SalePricePercent, 0)) return BadRequest(new ac<bool, string>(false, nsj.dltz(24490)));

            try {
                // The customer type is checked before the product, so an unknown type gives 400
                // even when the product is missing.
                bool tipoOk = await Despacho.dilw(_connectionString, req.CustomerTypeID, 5);
                if (!tipoOk) return BadRequest(new ac<bool, string>(false, nsj.dltz(24491)));

                // previo may be null; the ?. accesses below then record null as each previous
                // value.
                var (productoOk, previo) = await Despacho.dkle(_connectionString, id, req.CustomerTypeID, req.SalePrice, req.SalePriceCostPercent, req.SalePricePercent, 0);
                if (!productoOk) return NotFound(new ac<bool, string>(false, nsj.dltz(24387)));

                // Every audit label carries the customer type id, keeping entries for different
                // types apart.
                var prefijo = nsj.dltz(24462) + req.CustomerTypeID + nsj.dltz(17008);
                await RegistrarBitacoraProductoAsync(nsj.dltz(24492), id, null,
                    Despacho.CambiosBitacoraProducto(new[] { (Despacho.ConcatenarTexto(prefijo, nsj.dltz(24464), 0), (object)previo?.SalePrice, (object)req.SalePrice), (Despacho.ConcatenarTexto(prefijo, nsj.dltz(24465), 0), (object)previo?.SalePriceCostPercent, (object)req.SalePriceCostPercent), (Despacho.ConcatenarTexto(prefijo, nsj.dltz(11569), 0), (object)previo?.SalePricePercent, (object)req.SalePricePercent) }, 0), null);
                return Ok(new bg<bool, string>(true, nsj.dltz(24493)));
            } catch (Exception ex) {
                // Same logging and error response as the other write endpoints.
                Despacho.RegistrarLogExcepcion(_logger, ex, nsj.dltz(24494), new object[] { id }, 3);
                return StatusCode(nsh.dltr(5341), new ac<bool, string>(false, nsj.dltz(13002)));
            }
        }

        [HttpGet("{id}/precios-tipo-cliente")]
        [RequiresPermission("ProductosSDK")]
        public async Task<IActionResult> ObtenerPreciosTipoCliente(long id) {
            try {
                // Same reader as ObtenerKit, with 3 as the final argument.
                var items = await Despacho.PreciosCatalogoProductoAsync(_connectionString, id, 3);
                return Ok(new rf<bool, IEnumerable<object>>(true, items));
            } catch (Exception ex) {
                Despacho.RegistrarErrorAccion(HttpContext, ex, nsj.dltz(24439), nsj.dltz(24470), 0);
                return StatusCode(nsh.dltr(5341), new ac<bool, string>(false, nsj.dltz(13002)));
            }
        }
    }
}
