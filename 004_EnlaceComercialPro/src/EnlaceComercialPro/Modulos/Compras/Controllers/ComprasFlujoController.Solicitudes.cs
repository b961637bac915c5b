/*
 * Serves read-only HTTP GET endpoints for purchase requests. Each action opens its own
 * SqlConnection, hands the query to a Db helper, and either wraps the result in a JSON envelope
 * with an ok flag or returns stored file bytes directly. Any other failure is logged and answered
 * with a generic 500 body, so exception details never reach the client. The actions share only the
 * connection string and logger fields, and they can be called in any order.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Data;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpGet("solicitudes")]
        public async Task<IActionResult> Solicitudes([FromQuery] string estado = null, [FromQuery] string search = null)
        {
            try
            {
                // The using declaration disposes the connection when the try block exits,
                // including when an exception is thrown.
                using var conn = new SqlConnection(_connectionString);
                var data = await Db.CFConsultarSolicitudesAsync(conn, estado, search);
                return Ok(new { ok = true, data = data });
            }
            catch (SqlException ex) when (ex.Number == 208)
            {
                // SQL Server error 208 means invalid object name. Only that number becomes an
                // empty success with a notice, and every other database error falls through to the
                // 500 branch.
                return Ok(new { ok = true, data = Array.Empty<object>(), aviso = "Tablas del módulo en despliegue." });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[ComprasFlujo] Error listando solicitudes");
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpGet("solicitudes/{id:long}/sat-comprobante")]
        public async Task<IActionResult> DescargarSatComprobante(long id, [FromQuery] string tipo = null)
        {
            try
            {
                using var conn = new SqlConnection(_connectionString);
                var comp = await Db.CFObtenerSatComprobanteBinAsync(conn, id);
                if (comp == null) return NotFound();
                // Only "pdf", in any letter case, selects the PDF. A null, missing or other tipo
                // value serves the XML.
                if (string.Equals(tipo, "pdf", StringComparison.OrdinalIgnoreCase))
                {
                    if (comp.Pdf == null) return NotFound(new { ok = false, error = "Sin cotizador (comprobante SAT) para esta solicitud." });
                    byte[] pdfBytes = comp.Pdf;
                    string pdfNombre = comp.PdfNombre;
                    // Without a stored file name, a request with id 42 downloads as
                    // comprobante-42.pdf.
                    return File(pdfBytes, "application/pdf", pdfNombre ?? $"comprobante-{id}.pdf");
                }
                if (comp.Xml == null) return NotFound(new { ok = false, error = "Sin XML (comprobante SAT) para esta solicitud." });
                byte[] xmlBytes = comp.Xml;
                string xmlNombre = comp.XmlNombre;
                return File(xmlBytes, "application/xml", xmlNombre ?? $"comprobante-{id}.xml");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[ComprasFlujo] Error descargando comprobante SAT {Id}", id);
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpGet("solicitudes/{id:long}/cotizacion")]
        public async Task<IActionResult> DescargarCotizador(long id)
        {
            try
            {
                using var conn = new SqlConnection(_connectionString);
                var bin = await Db.CFObtenerCotizadorBinAsync(conn, id);
                // An empty byte array is treated the same as a missing one.
                if (bin == null || bin.Length == 0) return NotFound(new { ok = false, error = "Sin cotizador." });
                // The stored bytes are decoded as UTF-8 and returned as a JSON string, not as a
                // file download.
                return Ok(new { ok = true, xml = Encoding.UTF8.GetString(bin) });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[ComprasFlujo] Error cotizador archivo {Id}", id);
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }

        [HttpGet("avisos-recientes")]
        public async Task<IActionResult> AvisosRecientes([FromQuery] bool todos = false, [FromQuery] string q = null)
        {
            try
            {
                var limit = todos ? 2000 : 200;
                using var conn = new SqlConnection(_connectionString);
                var rows = await Db.CFListarAvisosAsync(conn, q, limit + 1);
                var hasMore = rows.Count > limit;
                if (hasMore) rows = rows.Take(limit).ToList();
                return Ok(new { ok = true, items = rows, truncado = hasMore });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "[ComprasFlujo] Error avisos");
                return StatusCode(500, new { ok = false, error = "Error interno." });
            }
        }
    }
}
