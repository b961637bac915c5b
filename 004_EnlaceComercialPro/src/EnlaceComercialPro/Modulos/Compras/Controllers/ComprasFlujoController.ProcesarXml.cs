/*
 * Two purchasing endpoints on a partial controller whose helpers, connection string and logger are
 * declared elsewhere in the class. The XML endpoint runs a fixed chain: parse the CFDI, reject it
 * if the issuer RFC or UUID is missing or the type is not "I", then run ValidarMonedaMxn,
 * ValidarReceptorEmpresa and ValidarSatVigente. It then resolves or registers the supplier, checks
 * its requirements, records and stores the XML, uploads it, matches concepts and builds one
 * response. Each validation helper returns an error string or null, and the first non-null string
 * ends the request with a 400. The history endpoint passes its optional query to
 * ConsultarHistorial and wraps the rows.
 */
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared;
using System.Text.Json;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    [HttpPost("procesar-xml")]
    public async Task<IActionResult> ProcesarXml([FromBody] JsonElement body)
    {
        try
        {
            // A missing property or a JSON null gives an empty string, which the next line
            // rejects. A non-string value makes GetString throw, and the outer handler turns that
            // into a 500.
            var xml = body.TryGetProperty("xml", out var xv) ? xv.GetString() ?? "" : "";
            if (string.IsNullOrWhiteSpace(xml)) return BadRequest(new { ok = false, error = "xml requerido" });

            XfCfdi cf;
            // Parse failures are logged as warnings and answered with a 400, so they never reach
            // the generic 500 handler.
            try { cf = ParseCfdi(xml); }
            catch (Exception ex) { _logger.LogWarning(ex, "Parseo CFDI falló"); return BadRequest(new { ok = false, error = "XML inválido" }); }

            if (string.IsNullOrWhiteSpace(cf.Rfc)) return BadRequest(new { ok = false, error = "El XML no contiene RFC de emisor" });
            if (string.IsNullOrWhiteSpace(cf.Uuid)) return BadRequest(new { ok = false, error = "El XML no contiene UUID del timbrado" });
            // The comparison is ordinal and case-sensitive, so only an exact "I" passes; null or
            // "i" is rejected.
            if (cf.TipoComprobante != "I") return BadRequest(new { ok = false, error = $"El CFDI es de tipo '{cf.TipoComprobante}'; solo se procesan comprobantes de ingreso" });

            var monErr = ValidarMonedaMxn(cf);
            if (monErr != null) return BadRequest(new { ok = false, error = monErr });

            var recErr = await ValidarReceptorEmpresa(cf);
            if (recErr != null) return BadRequest(new { ok = false, error = recErr });

            var vigErr = await ValidarSatVigente(cf, false);
            if (vigErr != null) return BadRequest(new { ok = false, error = vigErr });

            // This one connection is shared by every helper below and is disposed when the method
            // returns.
            using var cn = new SqlConnection(_connectionString);

            long cveProveedor = 0;
            string? nombreProv = null;
            bool proveedorNuevo = false;
            dynamic? prov = await ComprasFlujoController.BuscarProveedorPorRfc(cn, cf.Rfc);
            // When no supplier has the issuer RFC, one is registered from the issuer's name, RFC,
            // regime and place of issue, and the response marks it as new.
            if (prov != null)
            {
                cveProveedor = (long)prov.Id;
                nombreProv = (string)prov.Nombre;
            }
            else
            {
                (cveProveedor, nombreProv) = await AltaProveedorEnBridge(cf.RazonEmisor, cf.Rfc, cf.RegimenFiscal, cf.LugarExpedicion);
                proveedorNuevo = true;
            }

            // Requirements depend on the resolved supplier id, so this must follow supplier
            // resolution; a newly registered supplier is checked too.
            var requisitosCfdi = await CargarRequisitosCFDI(cn, cveProveedor);
            var errReq = await ValidarRequisitosCFDI(cn, requisitosCfdi, cf);
            if (errReq != null) return BadRequest(new { ok = false, error = errReq });

            // Recording and storing happen only after every check above has passed, so a 400
            // response leaves nothing saved.
            await RegistrarCfdiSiNoExiste(cn, cf);
            await GuardarXmlEnCarpetaLorlerel(cn, xml, cf.Uuid);

            var (rfcActivo, _) = await EmpresaRfcActiva();
            (bool subidoAlAdd, bool xmlYaExistia, string? errSubir) resultadoSubida = await SubirCfdiRecibidoAlAdd(xml, rfcActivo);

            var homol = await HomologarEnBridge(cveProveedor, cf.Conceptos);

            var conceptosResultado = new List<object>();
            int conceptosEncontrados = 0;
            for (int i = 0; i < cf.Conceptos.Count; i++)
            {
                var c = cf.Conceptos[i];
                // Matching results are paired with concepts by position. If fewer results come
                // back than there are concepts, the extra concepts stay unmatched.
                var hom = i < homol.Count ? homol[i] : null;
                bool encontrado = hom.HasValue && hom.Value.ProductoId.HasValue;
                if (encontrado) conceptosEncontrados++;
                // The discount is a whole-number percentage using Math.Round's default to-even
                // rounding. For example, 12.5 on 100 gives 12.5, which rounds to 12, while 15 on
                // 200 gives 7.5, which rounds to 8. An Importe of zero or less gives 0 and avoids
                // division by zero.
                double descuentoPct = c.Importe > 0 ? (double)Math.Round(c.Descuento / c.Importe * 100m) : 0;
                conceptosResultado.Add(new
                {
                    noIdentificacion = c.NoIdentificacion,
                    descripcion = c.Descripcion,
                    claveProdServ = c.ClaveProdServ,
                    claveUnidad = c.ClaveUnidad,
                    cantidad = c.Cantidad,
                    precio = c.ValorUnitario,
                    descuento = descuentoPct,
                    tasaIva = c.TasaIva,
                    ivaExento = c.IvaExento,
                    noObjetoImp = c.NoObjetoImp,
                    productoId = encontrado ? hom!.Value.ProductoId : null,
                    clave = encontrado ? hom!.Value.Clave : null,
                    nombreProducto = encontrado ? hom!.Value.NombreProducto : null,
                    via = encontrado ? hom!.Value.Via : null,
                    matched = encontrado
                });
            }

            long docAsignado = 0;
            if (!string.IsNullOrWhiteSpace(cf.Uuid))
                docAsignado = (await BuscarDocumentoPorUuid(cn, cf.Uuid.ToUpper())).GetValueOrDefault();

            string? tipoDocSugerido = null;
            try
            {
                var tipoProveedor = await ObtenerTipoDocumentoProveedor(cn, cveProveedor);
                // Supplier type 1 suggests "compra" and 2 suggests "gasto"; any other value or
                // null leaves no suggestion. Errors here are only logged at debug level, so the
                // response still succeeds.
                tipoDocSugerido = tipoProveedor.GetValueOrDefault() == 1 ? "compra" : tipoProveedor.GetValueOrDefault() == 2 ? "gasto" : null;
            }
            catch (Exception ex) { _logger.LogDebug(ex, "No se pudo determinar el tipo de documento sugerido"); }

            return Ok(new
            {
                ok = true,
                tipoDocSugerido = tipoDocSugerido,
                proveedor = new { id = cveProveedor, rfc = cf.Rfc, nombre = nombreProv, nuevo = proveedorNuevo },
                comprobante = new { serie = cf.Serie, folio = cf.Folio, total = cf.Total, uuid = cf.Uuid },
                resumen = new { conceptos = cf.Conceptos.Count, matched = conceptosEncontrados, sinMatch = cf.Conceptos.Count - conceptosEncontrados },
                yaAsignado = docAsignado > 0,
                docAsignado = docAsignado,
                add = new { almacenado = resultadoSubida.subidoAlAdd, yaExiste = resultadoSubida.xmlYaExistia, error = resultadoSubida.errSubir },
                items = conceptosResultado
            });
        }
        catch (Exception ex)
        {
            // Any other exception, including those from helper calls, becomes a 500 with a generic
            // message.
            _logger.LogError(ex, "Error al procesar el XML de compra");
            return StatusCode(500, new { ok = false, error = "No se pudo procesar el XML" });
        }
    }

    [HttpGet("historial")]
    public async Task<IActionResult> Historial([FromQuery] string? q = null)
    {
        try
        {
            using var cn = new SqlConnection(_connectionString);
            // The query is passed as received and is null when absent.
            var items = await ConsultarHistorial(cn, q);
            return Ok(new { ok = true, items });
        }
        catch (Exception ex) { _logger.LogError(ex, "Error al consultar el historial de compras"); return StatusCode(500, new { ok = false, error = "No se pudo consultar el historial" }); }
    }
}
