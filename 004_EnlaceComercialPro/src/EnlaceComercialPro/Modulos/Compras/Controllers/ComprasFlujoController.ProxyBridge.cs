/*
 * Forwards purchase-order workflow requests to the purchasing service and maps its reply to one of
 * three HTTP outcomes, then lets the caller write an audit entry from that result. It also builds
 * a budget summary for requisition lines from SQL lookups per purchase order and product, and
 * classifies a warehouse-entry transfer from three counts before recording it inside the caller's
 * transaction. The proxy keeps no state between calls, since each request creates its own client.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using static EnlaceComercialPro.Modulos.Compras.Servicios.ComprasFlujoServicio;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    /// <summary>
    /// Proxy al comprasservice para el flujo de los pedidos de compra: reenvía la petición y
    /// devuelve el mismo JSON.
    /// </summary>
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>
        /// Reenvía el cuerpo JSON al comprasservice y devuelve la respuesta intacta. Timeout de 120 s.
        /// </summary>
        private async Task<IActionResult> ProxyAlBridge(string ruta, JsonElement body, string etiqueta)
        {
            try
            {
                // The client is created per call with a 120-second timeout and disposed when the
                // method ends.
                using var client = _bridgeFactory.Create(TimeSpan.FromSeconds(120));
                var content = new StringContent(body.GetRawText(), Encoding.UTF8, "application/json");
                // Query parameters come from QueryDeLlamada on the same body and are appended to
                // the route before posting, while the body itself is sent unchanged.
                ruta += QueryDeLlamada(body);
                using var resp = await client.PostAsync(ruta, content);
                var raw = await resp.Content.ReadAsStringAsync();
                bool okBridge = false;
                // okBridge stays false if the reply is not JSON, has no "ok" property, or "ok" is
                // not a boolean, because GetBoolean throws in that last case and the catch
                // swallows it.
                try { using var d = JsonDocument.Parse(raw); if (d.RootElement.TryGetProperty("ok", out var o)) okBridge = o.GetBoolean(); } catch { }

                // Status is checked before the ok flag, so a non-success reply always becomes 502
                // even if its body says ok:true.
                if (!resp.IsSuccessStatusCode)
                {
                    _logger.LogError("{Lbl}: el comprasservice respondió {Status}: {Body}", etiqueta, (int)resp.StatusCode, raw);
                    // The caller gets a generic message; the service's body appears only in the
                    // log.
                    return StatusCode(StatusCodes.Status502BadGateway, new { ok = false, error = "No se pudo completar la operación." });
                }
                // ok:false del comprasservice: se conserva HTTP 200 con el mensaje legible.
                if (!okBridge)
                {
                    _logger.LogError("{Lbl}: el comprasservice devolvió ok:false: {Body}", etiqueta, raw);
                    return StatusCode(StatusCodes.Status200OK, new { ok = false, error = ExtraerMensaje(raw) });
                }
                // Only a success status with ok:true passes the raw JSON through untouched.
                return Content(raw, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "{Lbl}: error llamando al bridge", etiqueta);
                // Timeouts, connection failures and other exceptions from the call also become 502
                // with the same generic message.
                return StatusCode(StatusCodes.Status502BadGateway, new { ok = false, error = "No se pudo completar la operación." });
            }
        }

        /// <summary>Resumen estimado / ordenado / facturado de las líneas con OC (null si ninguna tiene OC).</summary>
        private static async Task<object?> ResumenPresupuestoAsync(List<RecReqLinRow> lin, SqlConnection db)
        {
            // Each purchase order is queried once even when several lines share it; with no linked
            // order the method returns null instead of a zero summary.
            var ocs = lin.Where(l => l.OcDocumentId.HasValue).Select(l => l.OcDocumentId!.Value).Distinct().ToList();
            if (ocs.Count == 0) return null;

            var resumenOcs = new List<object>();
            decimal ordenado = 0m;
            decimal facturado = 0m;
            var precios = new Dictionary<(long oc, int producto), (decimal? precioOc, decimal? precioFactura)>();

            foreach (var oc in ocs)
            {
                var (folio, total, vigente) = await CabeceraOcAsync(db, oc);
                var facturas = await FacturasDeOcAsync(db, oc);
                decimal totalFacturado = facturas.Count == 0 ? 0m : await TotalFacturadoAsync(db, facturas);
                // A cancelled order adds nothing to the overall ordered or invoiced totals, but
                // its own invoiced amount is still reported in its per-order entry.
                if (vigente)
                {
                    ordenado += total;
                    facturado += totalFacturado;
                }
                resumenOcs.Add(new
                {
                    ocId = oc,
                    folio,
                    ordenado = vigente ? total : 0m,
                    facturado = totalFacturado,
                    cancelada = !vigente,
                    facturas = facturas.Count
                });

                // Prices are fetched once per distinct (order, product) pair and cached, so
                // repeated lines for the same product reuse one lookup.
                foreach (var producto in lin.Where(l => l.OcDocumentId == oc && l.ProductID.HasValue)
                                            .Select(l => l.ProductID!.Value)
                                            .Distinct())
                {
                    var precioOc = await PrecioOcAsync(db, oc, producto);
                    decimal? precioFactura = facturas.Count == 0 ? null : await PrecioFacturadoAsync(db, facturas, producto);
                    precios[(oc, producto)] = (precioOc, precioFactura);
                }
            }

            var lineas = lin.Where(l => l.OcDocumentId.HasValue && l.ProductID.HasValue)
                .Select(l =>
                {
                    // Every pair reaching here was filled in the loop above, since both come from
                    // the same lines with order and product set.
                    precios.TryGetValue((l.OcDocumentId!.Value, l.ProductID!.Value), out var p);
                    return new
                    {
                        ocId = l.OcDocumentId.Value,
                        productId = l.ProductID.Value,
                        cantidad = l.CantidadCompra,
                        precioAutorizado = l.PrecioAutorizado,
                        precioCompra = l.PrecioCompra,
                        precioOc = p.precioOc,
                        precioFactura = p.precioFactura
                    };
                })
                .ToList();

            // Lines without a product still count toward the estimate although they are left out
            // of lineas. Each line is rounded before summing with the default to-even rounding:
            // quantity 3 at a purchase price of 10.555 gives 31.665, which rounds to 31.66.
            var estimado = lin.Where(l => l.OcDocumentId.HasValue)
                .Sum(l => Math.Round(l.CantidadCompra.GetValueOrDefault() * (l.PrecioAutorizado ?? l.PrecioCompra.GetValueOrDefault()), 2));

            return new
            {
                estimado,
                ordenado,
                facturado,
                diferencia = Math.Round((facturado > 0m ? facturado : ordenado) - estimado, 2),
                ocs = resumenOcs,
                lineas
            };
        }

        private static async Task TransferirEntradasAlmacenAsync(SqlConnection db, long submitId, SqlTransaction tx, string usuario)
        {
            var (entradas, entradasEnUso, salidas) = await MigracionEntradas.ConteosAlmacenAsync(db, submitId, tx);

            string operationType;
            // Any entry count above zero gives a green pass, marked as in use when entries in use
            // or exits also exist; all three counts at zero give "gris".
            if (entradas > 0)
                operationType = entradasEnUso > 0 || salidas > 0 ? "PASE VERDE ENTRADAS EN USO" : "PASE VERDE";
            else
                operationType = entradasEnUso > 0 && salidas > 0 ? "PASE VERDE ENTRADAS EN USO" : entradasEnUso > 0 ? "hay salidas de almacén" : "gris";

            // The operation is recorded on the caller's transaction, so it commits or rolls back
            // with the rest of the transfer.
            await TrazasHelpers.RegistrarOperacionAsync(db, submitId, operationType, usuario, tx);
        }

        [NonAction]
        public async Task<IActionResult> OperacionConBitacora(JsonElement body)
        {
            var resultado = await ProxyAlBridge("", body, "");
            long srcId = JsonLong(body, "", "");
            var payload = InfoResultado(resultado).Item3;
            // The audit write is awaited before the proxy result is returned, so an exception from
            // it propagates instead of the forwarded response.
            await BitacoraDeResultadoAsync("", resultado, srcId, JsonLong(payload, "", ""), JsonDec(payload, ""), null);
            return resultado;
        }
    }
}
