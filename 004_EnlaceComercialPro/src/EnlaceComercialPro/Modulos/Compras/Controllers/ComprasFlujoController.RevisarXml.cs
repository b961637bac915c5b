/*
 * Reads a supplier's CFDI XML from a JSON body and reports, without writing anything, who issued
 * it and what it contains. RevisarXml parses an invoice through ParseCfdi. RevisarComplementoPago
 * loads a payment complement through CargarXmlSeguro and walks its DoctoRelacionado elements
 * itself. Both look up the supplier by issuer RFC on a connection created per request, and report
 * proveedorId 0 with encontrado false when there is no match. CargarReglasProveedorAsync puts
 * per-supplier overrides on top of general settings and falls back to fixed rules if loading
 * fails.
 */
using System.Globalization;
using System.Text.Json;
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>
    /// Revisa un XML antes de aprobarlo: identifica al proveedor por el RFC emisor y devuelve tipo,
    /// concepto, monto y tasa de IVA. No escribe nada al ERP.
    /// </summary>
    [HttpPost("revisar-xml")]
    public async Task<IActionResult> RevisarXml([FromBody] JsonElement body)
    {
        try
        {
            // A missing property and a JSON null both become an empty string, so they get the same
            // 400 as whitespace content.
            var xmlContenido = body.TryGetProperty("xmlContenido", out var xmlElem) ? xmlElem.GetString() ?? "" : "";
            if (string.IsNullOrWhiteSpace(xmlContenido))
                return BadRequest(new { ok = false, error = "No se recibió el contenido del XML." });

            CfdiParseado cfdi;
            // Parse errors are caught here so that a malformed document returns 400 with a warning
            // and does not reach the outer 500 handler.
            try
            {
                cfdi = ParseCfdi(xmlContenido);
            }
            catch (Exception exParse)
            {
                _logger.LogWarning(exParse, "CFDI no válido al revisar XML (flujo compras).");
                return BadRequest(new { ok = false, error = "No se pudo leer el XML. Verifique que sea un CFDI válido." });
            }

            if (string.IsNullOrWhiteSpace(cfdi.RfcEmisor))
                return BadRequest(new { ok = false, error = "El XML no contiene el RFC del emisor." });

            var tipoComprobante = "";
            tipoComprobante = cfdi.TipoComprobante;

            using var db = new SqlConnection(_connectionString);

            // GetValueOrDefault turns a null lookup into 0, so an unknown supplier still gets a
            // successful response, with encontrado false.
            var proveedorId = (await BuscarProveedorIdPorRfcAsync(db, cfdi.RfcEmisor)).GetValueOrDefault();
            // A positive Total wins; a zero Total falls back to SubTotal, so Total 0 with SubTotal
            // 1000 reports 1000.
            var monto = cfdi.Total > 0m ? cfdi.Total : cfdi.SubTotal;
            // Only the first concept is read; with no concepts the rate defaults to 0.16.
            var tasaIva = cfdi.Conceptos.Count > 0 ? cfdi.Conceptos[0].TasaIva : 0.16m;
            // A blank or missing first description yields "Nota de crédito" for type E and
            // "Compra" for any other type, including an empty one.
            var concepto = cfdi.Conceptos.Count > 0 && !string.IsNullOrWhiteSpace(cfdi.Conceptos[0].Descripcion)
                ? cfdi.Conceptos[0].Descripcion
                : tipoComprobante == "E" ? "Nota de crédito" : "Compra";

            return Ok(new
            {
                ok = true,
                proveedorId,
                encontrado = proveedorId > 0,
                rfc = cfdi.RfcEmisor,
                nombre = cfdi.NombreEmisor,
                uuid = cfdi.Uuid,
                tipo = tipoComprobante == "E" ? "Egreso" : "Ingreso",
                concepto,
                monto,
                tasaIva,
            });
        }
        catch (Exception ex)
        {
            // Any other failure, including database errors, is logged and answered with a generic
            // 500, so no exception detail reaches the client.
            _logger.LogError(ex, "Error al revisar XML (flujo compras).");
            return StatusCode(500, new { ok = false, error = "Error interno del servidor." });
        }
    }

    /// <summary>
    /// Revisa un complemento de pago: identifica al proveedor y cruza cada documento relacionado con su saldo.
    /// </summary>
    [HttpPost("revisar-complemento-pago")]
    public async Task<IActionResult> RevisarComplementoPago([FromBody] JsonElement body)
    {
        try
        {
            var xmlContenido = body.TryGetProperty("xmlContenido", out var xmlElem) ? xmlElem.GetString() ?? "" : "";
            if (string.IsNullOrWhiteSpace(xmlContenido))
                return BadRequest(new { ok = false, error = "No se recibió el contenido del XML." });

            XDocument doc;
            try
            {
                doc = CargarXmlSeguro(xmlContenido);
            }
            catch (Exception exParse)
            {
                _logger.LogWarning(exParse, "XML no válido al revisar complemento de pago (flujo compras).");
                return BadRequest(new { ok = false, error = "No se pudo leer el XML. Verifique que sea un CFDI válido." });
            }

            var root = doc.Root;
            if (root == null)
                return BadRequest(new { ok = false, error = "El XML no tiene elemento raíz." });

            var ns = root.Name.Namespace;
            // The attribute is trimmed and upper-cased, so " p " passes; a missing attribute
            // becomes empty and is rejected.
            if (((string?)root.Attribute("TipoDeComprobante") ?? "").Trim().ToUpperInvariant() != "P")
                return BadRequest(new { ok = false, error = "El XML no es un complemento de pago." });

            // Emisor is looked up in the root's namespace, so it is found only if it shares that
            // namespace.
            var emisor = root.Element(ns + "Emisor");
            var rfc = ((string?)emisor?.Attribute("Rfc") ?? "").Trim();
            if (string.IsNullOrWhiteSpace(rfc))
                return BadRequest(new { ok = false, error = "El XML no contiene el RFC del emisor." });

            using var db = new SqlConnection(_connectionString);

            var proveedorId = (await BuscarProveedorIdPorRfcAsync(db, rfc)).GetValueOrDefault();
            var facturas = new List<object>();
            var noEncontradas = new List<object>();

            // Matching by local name ignores namespaces and depth, so related documents are found
            // wherever they are nested.
            foreach (var docto in root.Descendants().Where(e => e.Name.LocalName == "DoctoRelacionado"))
            {
                // The UUID is upper-cased before lookup. An empty IdDocumento is skipped and is
                // not listed as unmatched either.
                var uuid = ((string?)docto.Attribute("IdDocumento") ?? "").Trim().ToUpper();
                // Invariant culture reads "1,234.50" as 1234.50; an absent or unparsable ImpPagado
                // becomes 0 instead of failing.
                var monto = decimal.TryParse((string?)docto.Attribute("ImpPagado") ?? "", NumberStyles.Number, CultureInfo.InvariantCulture, out var m) ? m : 0m;
                if (string.IsNullOrWhiteSpace(uuid))
                    continue;

                // The balance expression from SaldoRealSql is built for the alias "d"; the dynamic
                // result's members are cast when the entry is added.
                dynamic? documento = await BuscarDocumentoPorUuidAsync(db, uuid, SaldoRealSql("d"));
                if (documento != null)
                {
                    // monto is the amount paid according to the XML and balance is the open
                    // balance in the database; they are returned side by side without being
                    // compared.
                    facturas.Add(new
                    {
                        documentId = (long)documento.DocumentId,
                        folio = (string)documento.Folio,
                        balance = (decimal)documento.Balance,
                        monto,
                        uuid,
                    });
                }
                else
                {
                    // Unmatched UUIDs keep their paid amount so the caller can show what could not
                    // be applied.
                    noEncontradas.Add(new { uuid, monto });
                }
            }

            return Ok(new { ok = true, proveedorId, encontrado = proveedorId > 0, rfc, facturas, noEncontradas });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al revisar complemento de pago (flujo compras).");
            return StatusCode(500, new { ok = false, error = "Error interno del servidor." });
        }
    }

    /// <summary>Reglas de pago y cumplimiento del proveedor: configuración general y, si existe, la fila del proveedor.</summary>
    private async Task<ReglasProveedor> CargarReglasProveedorAsync(SqlConnection db, long provId)
    {
        var reglas = new ReglasProveedor();
        try
        {
            var cfg = await DashboardConfigHelper.FetchConfigClaveValorAsync(db);
            // Keys are compared case-insensitively and the first match wins; an absent key yields
            // null.
            string? Cfg(string clave) =>
                cfg.FirstOrDefault(x => string.Equals(x.Clave, clave, StringComparison.OrdinalIgnoreCase))?.Valor;

            reglas.FormaPago = Cfg("ComprasFlujoFormaPago");
            reglas.UsoCfdi = Cfg("ComprasFlujoUsoCfdi");
            reglas.MetodoPago = Cfg("ComprasFlujoMetodoPago");
            // Only the exact string "1" enables the flag; "true" or " 1" leave it off.
            reglas.ValidarRequisitos = Cfg("ComprasFlujoValidarRequisitos") == "1";
            reglas.TiposPermitidos = (Cfg("ComprasFlujoTiposPermitidos") ?? "I,E")
                .Split(',', StringSplitOptions.RemoveEmptyEntries)
                .Select(s => s.Trim())
                .Where(s => s.Length > 0)
                .ToArray();
            reglas.ValidarOpinion = Cfg("ComprasFlujoValidarOpinion32D") == "1";

            // Overrides are read only for a known supplier; provId 0 keeps the general settings.
            if (provId > 0)
            {
                var fila = await FetchReporteFilaSaldoProveedorAsync(db, provId);
                if (fila != null)
                {
                    // A blank supplier field does not clear the general value; only non-blank
                    // fields override it.
                    if (!string.IsNullOrWhiteSpace(fila.ReqFormaPago))
                        reglas.FormaPago = fila.ReqFormaPago.Trim();
                    if (!string.IsNullOrWhiteSpace(fila.ReqUsoCFDI))
                        reglas.UsoCfdi = fila.ReqUsoCFDI.Trim();
                    if (!string.IsNullOrWhiteSpace(fila.ReqMetodoPago))
                        reglas.MetodoPago = fila.ReqMetodoPago.Trim();
                    // Opinion fields are copied even when null, because they have no general
                    // setting.
                    reglas.Opinion32D = fila.Opinion32D?.Trim();
                    reglas.Opinion32DVigencia = fila.Opinion32DVigencia;
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al cargar reglas del proveedor {ProveedorId} (flujo compras).", provId);
            reglas.ValidarRequisitos = true;
            reglas.TiposPermitidos = new[] { "I", "E" };
            reglas.ConError = true;
        }
        return reglas;
    }
}
