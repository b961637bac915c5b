/*
 * Validates and stores the e-invoice XML attached to a supplier payment or note that has just been
 * saved, and serves two read-only listing endpoints. ProcesarXmlAdjuntoAsync runs after a save. It
 * takes the XML from the request body, reads the new record's id from the save action's JSON
 * result, loads the supplier and either the payment's linked invoices or the note's type and
 * total, then validates and persists. It returns null on success or when there is nothing to do,
 * and a prefixed message otherwise. Each GET endpoint creates its own connection and wraps the
 * helper's items in an ok envelope, or returns a 500 error.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Services;
using Google.Apis.Calendar.v3;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>
        /// A null return means success or nothing to process. Any other value is a user-facing
        /// message starting with "Pago: " or "Nota: ". Exceptions never escape this method.
        /// </summary>
        private async Task<string> ProcesarXmlAdjuntoAsync(bool esPago, JsonElement body, IActionResult result)
        {
            var prefijo = esPago ? "Pago: " : "Nota: ";
            try
            {
                var xml = XmlContenidoDe(body);
                if (string.IsNullOrWhiteSpace(xml))
                    return null;

                // Only a ContentResult with text can carry the saved record's id. Any other result
                // type skips XML processing silently.
                if (result is not ContentResult contenido || string.IsNullOrWhiteSpace(contenido.Content))
                    return null;

                long id = 0;
                // Parse errors are swallowed so they end in the id <= 0 message. For example,
                // {"id":"12"} holds a string, so TryGetInt64 fails or throws, and id stays 0.
                try
                {
                    using var doc = JsonDocument.Parse(contenido.Content);
                    if (doc.RootElement.TryGetProperty("id", out var idProp) && idProp.TryGetInt64(out var valor))
                        id = valor;
                }
                catch
                {
                }

                if (id <= 0)
                    return prefijo + "no se obtuvo el identificador del registro guardado.";

                using var cn = new SqlConnection(_connectionString);
                await cn.OpenAsync();

                var facturaIds = new List<long>();
                decimal? totalEsperado = null;
                long provId;
                string tipo;

                if (esPago)
                {
                    var proveedor = await ObtenerProveedorDePagoAsync(cn, id);
                    // A payment with no supplier yields provId 0, which is passed to validation
                    // unchanged.
                    provId = proveedor.GetValueOrDefault();
                    facturaIds = await ObtenerFacturasDePagoAsync(cn, id);
                    tipo = "PAGO";
                }
                else
                {
                    var nota = await ObtenerNotaProveedorAsync(cn, id);
                    provId = nota?.ProvId ?? 0L;
                    // Only a note whose ModuleID equals ModuloNotaCreditoId is checked as a credit
                    // note. A missing note is treated as "NOTA" with provId 0.
                    tipo = nota != null && nota.ModuleID == ModuloNotaCreditoId ? "NOTA_CREDITO" : "NOTA";
                    // The expected total is rounded to two decimals, so 1234.567 becomes 1234.57.
                    // Payments leave it null.
                    totalEsperado = nota != null ? Math.Round(nota.Total, 2) : null;
                }

                // The note id and payment id go in separate slots, with the unused one set to 0.
                // PersistirCfdiCompra below uses the same pairing in reverse order.
                var error = await ValidarXmlPagoNotaAsync(cn, xml, esPago, provId, facturaIds, tipo, totalEsperado,
                    esPago ? 0L : id, esPago ? id : 0L, false);
                if (error != null)
                {
                    _logger.LogWarning("XML rechazado (esPago={EsPago}, id={Id}): {Error}", esPago, id, error);
                    return prefijo + "el XML no es valido: " + error;
                }

                // True from persistence becomes a null (success) return. False becomes an error
                // message.
                return await PersistirCfdiCompra(cn, xml, esPago ? id : 0L, esPago ? 0L : id)
                    ? null
                    : prefijo + "no se pudo guardar el CFDI.";
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al procesar el XML adjunto (esPago={EsPago})", esPago);
                return prefijo + "error al procesar el XML.";
            }
        }

        [NonAction]
        public async Task<IActionResult> BuscarRegistros(string search)
        {
            try
            {
                // The connection is handed to BuscarRegistrosAsync without being opened here.
                using var cn = new SqlConnection(_connectionString);
                var items = await BuscarRegistrosAsync(cn, search);
                return Ok(new { ok = true, items });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en la busqueda");
                return StatusCode(500, new { ok = false, error = "Error al realizar la busqueda." });
            }
        }

        /// <summary>
        /// The int route constraint means a non-numeric clienteId fails route matching instead of
        /// reaching this method.
        /// </summary>
        [HttpGet("cliente/{clienteId:int}")]
        public async Task<IActionResult> ListarPorCliente(int clienteId)
        {
            try
            {
                using var cn = new SqlConnection(_connectionString);
                var items = await ListarPorClienteAsync(cn, clienteId);
                return Ok(new { ok = true, items });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error al listar por cliente");
                return StatusCode(500, new { ok = false, error = "Error al obtener los registros del cliente." });
            }
        }
    }
}
