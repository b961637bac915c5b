/*
 * Serves the finance endpoints of a partial MVC controller; each action opens its own SQL
 * connection, calls helpers defined elsewhere in the class or in ConsultasFinanzas, and turns
 * failures into JSON error responses. The CFDI download resolves a reference and its search roots
 * first, then checks who may see it. It then tries, in order, the stored file path, a search by
 * UUID and a rebuild from the database. The list endpoints parse optional dates and a customer
 * filter. They then return each database row as a dictionary, so it serializes as a JSON object.
 */
using System.Globalization;
using System.Text;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// API REST del módulo Finanzas.
    /// </summary>
    public partial class FinanzasController : Controller
    {
        /// <summary>
        /// Caps the customer search text, in characters, before it becomes a LIKE pattern in
        /// movimientos and conciliacion.
        /// </summary>
        private const int LargoMaximoFiltroCliente = 100;
        /// <summary>
        /// Row limit passed to ConciliacionAsync on every reconciliation query.
        /// </summary>
        private const int LimiteFilasConciliacion = 1000;

        // ===== CFDI: Descargar XML =====

        /// <summary>Descarga el XML del CFDI: archivo en disco o reconstrucción desde la BD.</summary>
        [HttpGet("cfdi/{folio}/xml")]
        public async Task<IActionResult> DescargarCfdiXml(
            string folio,
            [FromQuery] long? documentId, [FromQuery] long? operacionId)
        {
            // Used only for the download file name and error messages, so slashes become
            // underscores; for example "A/15" yields "A_15.xml". A null folio gives an empty base
            // name.
            var nombreBase = (folio ?? "").Replace("/", "_");
            CfdiRef? r;
            List<string> raices;
            try
            {
                // One connection serves both lookups and is disposed when the try block ends,
                // before any file I/O or rebuild runs.
                using var con = new SqlConnection(_connectionString);
                r = await ResolverCfdiAsync(con, folio ?? "", documentId, operacionId);
                raices = await RaicesCfdiAsync(con);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error generando CFDI html");
                return StatusCode(500, new { error = "Error generando CFDI html" });
            }

            if (r == null)
                return NotFound(new { error = $"CFDI {nombreBase} no encontrado" });

            // Internal callers and the three staff roles may download any CFDI. Any other caller
            // needs a customer id equal to the document's BusinessEntityID, and Timbrada must be
            // 1; otherwise the result is Forbid.
            var ok = EsInterno()
                || User.IsInRole("Administrador")
                || User.IsInRole("Operativo")
                || User.IsInRole("Finanzas");
            if (!ok)
            {
                long? uid = User.ObtenerIdCliente();
                if (uid == null || r.BusinessEntityID != uid || r.Timbrada != 1)
                    return Forbid();
            }

            try
            {
                string? path = null;
                // The stored path is used only if it is non-blank, lacks the "enc:v1:" prefix,
                // ends in .xml ignoring case and exists once trimmed. Anything else falls through
                // to the UUID search over the roots.
                if (!string.IsNullOrWhiteSpace(r.XmlPath)
                    && !r.XmlPath.TrimStart().StartsWith("enc:v1:")
                    && r.XmlPath.Trim().EndsWith(".xml", StringComparison.OrdinalIgnoreCase)
                    && System.IO.File.Exists(r.XmlPath.Trim()))
                    path = r.XmlPath.Trim();
                path ??= BuscarCfdiPorUuid(raices, r.Uuid, ".xml");
                if (path != null)
                {
                    // Stored files are sent byte for byte, unlike the rebuilt XML below, which is
                    // re-encoded.
                    var bytes = System.IO.File.ReadAllBytes(path);
                    return File(bytes, "application/xml", nombreBase + ".xml");
                }
            }
            catch (Exception ex)
            {
                // File errors are only logged, so the request still falls through to the database
                // rebuild.
                _logger.LogWarning(ex, "Error regenerando XML PAC/BD para DocumentID={DocumentID} OperationID={OperationID}", r.DocumentID, r.FinancialOperationID);
            }

            // A rebuild needs DocumentID; a reference with only an operation id ends in 404 when
            // no file was found.
            if (r.DocumentID.HasValue)
            {
                try
                {
                    // The second tuple element is discarded; an empty or null string counts as a
                    // failed rebuild and leads to 404.
                    var (xmlStr, _) = await ReconstruirCfdiXmlDesdeBd(r.DocumentID.Value, false);
                    if (!string.IsNullOrEmpty(xmlStr))
                    {
                        // Descarga HTTP: UTF-8 sin BOM para que el visor muestre el arbol XML.
                        var utf8 = new UTF8Encoding(false);
                        var bytes = utf8.GetBytes(xmlStr);
                        return File(bytes, "application/xml", nombreBase + ".xml");
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Error reconstruyendo CFDI desde BD para DocumentID={DocumentID}", r.DocumentID);
                }
            }

            // Sin fallback a archivos locales cifrados.
            return NotFound(new { error = $"CFDI {nombreBase} no encontrado" });
        }

        // ===== Movimientos por rango de fechas =====

        [HttpGet("movimientos")]
        public async Task<IActionResult> ObtenerMovimientos(
            [FromQuery] string? inicio, [FromQuery] string? fin, [FromQuery] string? cliente)
        {
            DateTime desde, hasta;
            // With no inicio, the range starts one month before today at midnight.
            if (string.IsNullOrWhiteSpace(inicio))
                desde = DateTime.Today.AddMonths(-1);
            else if (!DateTime.TryParse(inicio, CultureInfo.InvariantCulture, DateTimeStyles.None, out desde))
                return BadRequest(new { error = "Fecha de inicio inválida" });

            // With no fin, the range ends today at midnight. A given fin is pushed to the last
            // second of that day, so a fin of day D becomes D 23:59:59.
            if (string.IsNullOrWhiteSpace(fin))
                hasta = DateTime.Today;
            else if (DateTime.TryParse(fin, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f))
                hasta = f.Date.AddDays(1).AddSeconds(-1);
            else
                return BadRequest(new { error = "Fecha de fin inválida" });

            // Equal bounds are accepted; only an inverted range is rejected.
            if (hasta < desde)
                return BadRequest(new { error = "El rango de fechas es inválido" });

            try
            {
                using var con = new SqlConnection(_connectionString);
                string? filtroCliente = null;
                if (!string.IsNullOrWhiteSpace(cliente))
                {
                    var texto = cliente.Trim();
                    if (texto.Length > LargoMaximoFiltroCliente)
                        texto = texto.Substring(0, LargoMaximoFiltroCliente);
                    // Escapes LIKE wildcards so the text matches literally as a substring. "[" is
                    // replaced first, so the brackets added for % and _ are not escaped again; for
                    // example "5%_x" becomes "%5[%][_]x%".
                    filtroCliente = "%" + texto.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
                }

                IEnumerable<dynamic> filas = await ConsultasFinanzas.MovimientosAsync(con, desde, hasta, filtroCliente);
                // Each dynamic row is cast to a dictionary keyed by column name. If a row does not
                // support this, the exception is caught and the result is 500.
                return Ok(filas.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error consultando movimientos");
                return StatusCode(500, new { error = "Error consultando movimientos" });
            }
        }

        // ===== Estado de cuenta =====

        [HttpGet("estado-cuenta")]
        public async Task<IActionResult> ObtenerEstadoCuenta(
            [FromQuery] int? clienteId, [FromQuery] string? inicio, [FromQuery] string? fin)
        {
            try
            {
                // Non-internal callers cannot choose a customer: their own id replaces clienteId.
                // A missing or non-positive id yields an empty list, not an error.
                if (!EsInterno())
                {
                    long? uid = User.ObtenerIdCliente();
                    if (uid == null || uid.Value <= 0)
                        return Ok(new List<IDictionary<string, object>>());
                    // The long customer id is narrowed to int to match the query parameter.
                    clienteId = (int)uid.Value;
                }

                DateTime? desde = null;
                DateTime? hasta = null;
                if (!string.IsNullOrWhiteSpace(inicio))
                {
                    if (!DateTime.TryParse(inicio, CultureInfo.InvariantCulture, DateTimeStyles.None, out var i))
                        return BadRequest(new { message = "Fecha de inicio inválida" });
                    // Only the date part is kept, so a start at any time of day D begins at D
                    // 00:00.
                    desde = i.Date;
                }
                if (!string.IsNullOrWhiteSpace(fin))
                {
                    if (!DateTime.TryParse(fin, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f))
                        return BadRequest(new { message = "Fecha de fin inválida" });
                    // The end bound becomes the next midnight, so a fin of day D gives D+1 00:00.
                    // Here fin advances by a whole day, unlike the 23:59:59 bound used by
                    // movimientos.
                    hasta = f.Date.AddDays(1);
                }

                using var con = new SqlConnection(_connectionString);
                IEnumerable<dynamic> filas = await ConsultasFinanzas.EstadoCuentaAsync(con, clienteId, desde, hasta);
                return Ok(filas.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error consultando estado de cuenta");
                return StatusCode(500, new { message = "Error consultando movimientos" });
            }
        }

        // ===== Conciliación =====

        [HttpGet("conciliacion")]
        public async Task<IActionResult> ObtenerConciliacion(
            [FromQuery] string? desde, [FromQuery] string? hasta,
            [FromQuery] string? inicio, [FromQuery] string? fin,
            [FromQuery] int? anio, [FromQuery] int? mes,
            [FromQuery] string? cliente)
        {
            // The range helper fills fechaDesde and fechaHasta from whichever parameter set was
            // given. When it fails, its error text goes back in a 400 body.
            if (!TryRangoConciliacionCompat(desde, hasta, inicio, fin, anio, mes, out var fechaDesde, out var fechaHasta, out var error))
                return BadRequest(new { error });

            // Both headers are set before the query runs, so they are also sent on a 500.
            // Invariant culture makes the values "0.01" and "1" on every server locale.
            Response.Headers["X-Conciliacion-Tolerancia"] = 0.01m.ToString(CultureInfo.InvariantCulture);
            Response.Headers["X-Conciliacion-Version"] = decimal.One.ToString(CultureInfo.InvariantCulture);

            try
            {
                using var con = new SqlConnection(_connectionString);
                string? filtroCliente = null;
                if (!string.IsNullOrWhiteSpace(cliente))
                {
                    var texto = cliente.Trim();
                    if (texto.Length > LargoMaximoFiltroCliente)
                        texto = texto.Substring(0, LargoMaximoFiltroCliente);
                    // Same truncation and wildcard escaping as in movimientos, so both endpoints
                    // match customers the same way.
                    filtroCliente = "%" + texto.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
                }

                IEnumerable<dynamic> filas = await ConsultasFinanzas.ConciliacionAsync(con, fechaDesde, fechaHasta, filtroCliente, LimiteFilasConciliacion);
                return Ok(filas.Select(x => (IDictionary<string, object>)x).ToList());
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error consultando conciliación");
                return StatusCode(500, new { error = "Error consultando conciliación" });
            }
        }
    }
}
