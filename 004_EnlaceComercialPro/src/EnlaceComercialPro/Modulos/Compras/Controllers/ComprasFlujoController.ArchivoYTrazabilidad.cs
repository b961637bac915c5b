/*
 * Serves internal purchasing data over HTTP: an invoice XML looked up by UUID through the database
 * and two folder fallbacks, an order's traceability, a receipt's items, supplier invoice
 * registration forwarded to a bridge, and a taxpayer's blacklist status. Each action opens its own
 * SqlConnection from _connectionString and disposes it when the action ends. The read actions
 * confirm that the record exists before querying details. Unexpected failures are logged through
 * _logger and answered with a JSON body carrying ok false.
 */
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using EnlaceComercialPro.Modulos.Compras.Servicios;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>
    /// Sirve el XML de un CFDI por su UUID: primero lo busca en la base; si no está, lo lee de la
    /// carpeta de recibidos de Lorlerel y, como último recurso, de la carpeta base usando el nombre
    /// del archivo registrado. 404 si no se encuentra.
    /// </summary>
    [HttpGet("archivo/{uuid}")]
    public async Task<IActionResult> ArchivoPorUuid(string uuid)
    {
        // Null becomes empty, and the id is trimmed and upper-cased, so " abc " and "ABC" resolve
        // to the same record and the same file name.
        var id = (uuid ?? "").Trim().ToUpperInvariant();
        if (string.IsNullOrWhiteSpace(id)) return BadRequest(new { ok = false, error = "UUID requerido." });
        // TryUuidArchivo also yields the file name used for the Lorlerel folder lookup below. An id
        // that fails it is rejected before any database work.
        if (!TryUuidArchivo(id, out var archivo)) return BadRequest(new { ok = false, error = "UUID inválido." });
        try
        {
            using var db = new SqlConnection(_connectionString);
            var xml = await EventoIngresos.XmlPorUuidAsync(db, id);
            // Each fallback runs only while xml is still empty, so a database hit skips all file
            // access.
            if (string.IsNullOrEmpty(xml))
            {
                var carpeta = await ResolverCarpetaLorlerelRecibidos(db);
                if (!string.IsNullOrWhiteSpace(carpeta))
                {
                    var ruta = Path.Combine(carpeta, archivo);
                    if (System.IO.File.Exists(ruta))
                        xml = await System.IO.File.ReadAllTextAsync(ruta, default);
                }
            }
            if (string.IsNullOrEmpty(xml))
            {
                // The last fallback keeps only the file name of the registered path. It tries the
                // Traducidos subfolder before the base folder, and the first file that exists
                // wins.
                var rutaRegistrada = await EventoIngresos.EventoRutaArchivoPorUuidAsync(db, id);
                var carpetaBase = await EventoIngresos.CarpetaBaseAsync(db) ?? "";
                if (!string.IsNullOrWhiteSpace(rutaRegistrada) && !string.IsNullOrWhiteSpace(carpetaBase))
                {
                    var nombre = Path.GetFileName(rutaRegistrada);
                    var candidatos = new[] { Path.Combine(carpetaBase, "Traducidos", nombre), Path.Combine(carpetaBase, nombre) };
                    foreach (var candidato in candidatos)
                    {
                        if (!System.IO.File.Exists(candidato)) continue;
                        xml = await System.IO.File.ReadAllTextAsync(candidato, default);
                        break;
                    }
                }
            }
            if (string.IsNullOrEmpty(xml))
                return NotFound("No encontrado.");
            return File(Encoding.UTF8.GetBytes(xml), "application/xml", id + ".xml");
        }
        catch (Exception ex)
        {
            // The raw uuid is logged as received, not the normalized id.
            _logger.LogError(ex, "archivo/{Uuid}", uuid);
            return StatusCode(500, new { ok = false, error = "Error al servir el documento." });
        }
    }

    [HttpGet("trazabilidad")]
    public async Task<IActionResult> Trazabilidad([FromQuery] long ocId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Checking existence first means an unknown order gets 404 instead of a 200 with empty
            // collections.
            if (!await ComprasConsultas.OcExisteAsync(db, ocId))
                return NotFound(new { ok = false, error = "OC no encontrada." });
            var (items, recepciones, facturas, pagos, notas, totales) =
                await ComprasConsultas.TrazabilidadOcAsync(db, ocId, SaldoRealSql("oc"));
            return Ok(new { ok = true, items, recepciones, facturas, pagos, notas, totales });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "trazabilidad {OcId}", ocId);
            return StatusCode(500, new { ok = false, error = "Error al servir el documento." });
        }
    }

    [HttpGet("recepcion-items")]
    public async Task<IActionResult> RecepcionItems([FromQuery] long recId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            // Same pattern as the order lookup: an unknown receipt id gives 404 before any item
            // query runs.
            if (!await ComprasConsultas.RecepcionExisteAsync(db, recId))
                return NotFound(new { ok = false, error = "Recepción no encontrada." });
            var items = await ComprasConsultas.RecepcionItemsAsync(db, recId);
            return Ok(new { ok = true, items });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "recepcion-items {RecId}", recId);
            return StatusCode(500, new { ok = false, error = "Error al servir el documento." });
        }
    }

    /// <summary>--- Registro de factura ---.</summary>
    [HttpPost("registro-factura")]
    public async Task<IActionResult> RegistroFactura([FromBody] JsonElement body)
    {
        // ocId comes from the request body, so the audit entry can reference the order whatever
        // the bridge returns.
        var ocId = JsonLong(body, "ocId");
        var resultado = await ProxyAlBridge("compras/registro-factura", body, "registro-factura");
        var (_, _, datos) = InfoResultado(resultado);
        var ocResuelto = await ResolverOcAsync(ocId);
        var idDocumento = JsonLong(datos, "idDocumento", "id");
        // The audit record uses the document id from the bridge data when it is positive and falls
        // back to the order id otherwise. For example, idDocumento 0 with ocId 15 logs 15. The
        // bridge result is then returned to the caller unchanged.
        await BitacoraDeResultadoAsync(nameof(RegistroFactura), resultado, ocResuelto,
            idDocumento > 0 ? idDocumento : ocId, JsonDec(datos, "total"), null);
        return resultado;
    }

    [HttpGet("efos")]
    public async Task<IActionResult> EfosSituacion([FromQuery] string? rfc)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            var situacion = await EfosSituacionVigente(db, rfc ?? "");
            return Ok(new { ok = true, situacion });
        }
        catch (Exception ex)
        {
            // Failures are logged only as warnings and still answered with status 200, ok false
            // and an empty situacion.
            _logger.LogWarning(ex, "efos");
            return Ok(new { ok = false, situacion = "" });
        }
    }

    // Returns ok false only when the lookup throws. A blank RFC returns (true, "") without
    // querying, and a null lookup result becomes an empty string.
    private async Task<(bool ok, string situacion)> EfosSituacionEstricta(SqlConnection db, string rfc)
    {
        if (string.IsNullOrWhiteSpace(rfc)) return (true, "");
        try
        {
            var situacion = await EfosConsultas.SituacionPorRfcAsync(db, rfc) ?? "";
            return (true, situacion);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "efos {Rfc}", rfc);
            return (false, "");
        }
    }

    // Drops the ok flag, so a failed lookup and a taxpayer with no recorded status both come back
    // as an empty string.
    private async Task<string> EfosSituacionVigente(SqlConnection db, string rfc)
    {
        return (await EfosSituacionEstricta(db, rfc)).situacion;
    }
}
