/*
 * Serves purchase invoice data by UUID. Each action reads the company RFC over the base connection
 * string, then opens a second connection from AddConnInfo's client string for the lookups.
 * ComplementosDatos resolves the flow database from the RFC and loads the header, then concepts,
 * transfers and withholdings by the header's Id. ComplementosSolicitud gets the meta and content
 * database names through AddStoreResolver and fetches the stored XML. Database names must pass
 * DbNameOk before any query uses them, and unexpected exceptions are logged with the UUID and
 * returned as a 500 with a generic message.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    [HttpGet("complementos-datos")]
    public async Task<IActionResult> ComplementosDatos([FromQuery] string uuid)
    {
        // A blank or whitespace-only uuid is rejected before any connection is opened.
        if (string.IsNullOrWhiteSpace(uuid)) return BadRequest(new { ok = false, error = "Falta UUID" });
        try
        {
            var (client, store) = AddConnInfo();
            string rfc;
            // The RFC connection is scoped to this one statement, so it is disposed before the
            // client connection below is created.
            using (var rfcConn = new SqlConnection(_connectionString))
                rfc = await AddEmpresaRfc(rfcConn);
            using var conn = new SqlConnection(client);
            var db = await ComprasFlujoData.ResolverBdFlujoAsync(conn, rfc);
            // The resolved name is checked before it reaches any query, and a failure here is
            // answered with 404, not 400.
            if (!DbNameOk(db)) return NotFound(new { ok = false, error = "Base no disponible" });
            var header = await ComprasFlujoData.ObtenerEncabezadoAsync(conn, db, uuid.ToUpper(), rfc);
            if (header == null) return NotFound(new { ok = false, error = "Documento no encontrado" });
            // Child rows are fetched by the header's Id, not the UUID, so they are only read once
            // the header lookup has succeeded.
            Guid id = header.Id;
            var conceptos = await ComprasFlujoData.ObtenerConceptosAsync(conn, db, id);
            var traslados = await ComprasFlujoData.ObtenerTrasladosAsync(conn, db, id);
            IEnumerable<object> retenciones = Array.Empty<object>();
            // Any exception from the withholdings query is swallowed, so the response still
            // succeeds with an empty list instead of reaching the 500 handler.
            try
            {
                retenciones = await ComprasFlujoData.ObtenerRetencionesAsync(conn, db, id);
            }
            catch
            {
                // sin retenciones: se devuelve vacío
            }
            return Ok(new
            {
                ok = true,
                header = (object)header,
                conceptos,
                traslados,
                retenciones,
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Compras.ComplementosDatos {Uuid} falló", uuid);
            return StatusCode(500, new { ok = false, error = "No se pudo consultar." });
        }
    }

    [HttpPost("complementos-solicitud")]
    public async Task<IActionResult> ComplementosSolicitud([FromQuery] string uuid)
    {
        if (string.IsNullOrWhiteSpace(uuid)) return BadRequest(new { ok = false, error = "Falta UUID" });
        try
        {
            var (client, store) = AddConnInfo();
            string rfc;
            using (var rfcConn = new SqlConnection(_connectionString))
                rfc = await AddEmpresaRfc(rfcConn);
            // In this action a blank RFC stops the request here with 404.
            if (string.IsNullOrWhiteSpace(rfc)) return NotFound(new { ok = false, error = "No encontrado" });
            using var conn = new SqlConnection(client);
            var a = await AddStoreResolver.GetAddStoreAsync(conn, rfc);
            if (a == null) return NotFound(new { ok = false, error = "Cuenta no encontrada en compartidas" });
            var metaDb = a.MetaDb;
            var contentDb = a.ContentDb;
            if (!DbNameOk(metaDb) || !DbNameOk(contentDb))
                return BadRequest(new { ok = false, error = "Nombre de base inválido" });
            var xml = await ComprasFlujoData.ObtenerXmlAsync(conn, contentDb, metaDb, uuid.ToUpper(), rfc.Trim());
            // Trimming before the check means a whitespace-only XML value counts as empty and
            // returns 404, while a null result stays null.
            xml = xml?.Trim();
            if (string.IsNullOrEmpty(xml)) return NotFound(new { ok = false, error = "No encontrado" });
            return Ok(new { ok = true, xml });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Compras.ComplementosSolicitud {Uuid} falló", uuid);
            return StatusCode(500, new { ok = false, error = "No se pudo consultar." });
        }
    }
}
