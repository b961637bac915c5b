/*
 * Two POST endpoints: one replaces a stamped document with a new one built from the original's
 * items and linked back to its UUID, the other removes a location by Id. Replacement validates the
 * original on one connection, takes a named lock on a second connection, checks for an existing
 * replacement, then creates, links and reads the folio of the new document. The lock connection
 * and lock name are shared with the finally block, which releases and disposes them on every exit
 * path.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController
{
    /// <summary>
    /// Sustituye un CFDI timbrado (ventas o traslado): crea un documento nuevo a partir de las
    /// partidas del original, lo enlaza con el UUID original y devuelve su folio. Un candado por
    /// documento evita sustituciones simultáneas.
    /// </summary>
    [HttpPost("sustituir")]
    public async Task<IActionResult> Sustituir([FromBody] CpSustituirReq req, [FromServices] IConnectionStringAccessor ecp)
    {
        if (req == null || req.DocumentId <= 0) return BadRequest(new { ok = false, error = nsj.dltz(13967) });
        // Declared outside the try so the finally block can reach this connection on every exit,
        // including the early returns.
        SqlConnection? cnLock = null;
        // Set only after the lock call succeeds, so the finally block never releases a lock that
        // was not obtained.
        string? candadoTomado = null;
        try
        {
            try
            {
                bool esTraslado;
                using var cn = new SqlConnection(ecp.GetConexionIBC());
                await cn.OpenAsync();
                int moduloTraslado = await Despacho.EnteroDeConexionAsync(cn, 4);
                var orig = await Despacho.CfdiOriginalCartaPorteAsync(cn, req.DocumentId, 0);
                if (orig == null) return NotFound(new { ok = false, error = nsj.dltz(14316) });

                // A nonpositive module value makes esTraslado false, so the document can then
                // qualify only through module 47.
                esTraslado = moduloTraslado > 0 && orig.ModuleId == moduloTraslado;
                if (orig.ModuleId != 47 && !esTraslado)
                    return BadRequest(new { ok = false, error = nsj.dltz(14317) });
                // Only documents with CfdStatus 3 and a non-blank UUID pass, because the
                // replacement is linked through that UUID.
                if (orig.CfdStatus != 3 || string.IsNullOrWhiteSpace(orig.Uuid))
                    return BadRequest(new { ok = false, error = nsj.dltz(14318) });
                if (orig.Cancelado || orig.CancelStatus > 0)
                    return BadRequest(new { ok = false, error = nsj.dltz(14319) });
                if (orig.Transportes <= 0)
                    return BadRequest(new { ok = false, error = nsj.dltz(14320) });

                // The lock lives on its own connection, so it stays held while the first
                // connection does the work, until the finally block closes it.
                cnLock = new SqlConnection(ecp.GetConexionIBC());
                await cnLock.OpenAsync();
                string candado = nsj.dltz(14321) + orig.DocumentId;
                // A negative result answers Conflict and leaves candadoTomado null, so nothing is
                // released afterwards.
                if (await Despacho.TomarSesionCartaPorteAsync(cnLock, candado, 12) < 0)
                    return Conflict(new { ok = false, error = nsj.dltz(14322) });
                candadoTomado = candado;

                // The replacement check runs after the lock is taken, so two concurrent requests
                // cannot both pass it and each create a replacement.
                var existente = await Despacho.DocumentoCartaPorteAsync(cnLock, orig.DocumentId, 1);
                if (existente != null)
                    return Conflict(new
                    {
                        ok = false,
                        existenteId = existente.DocumentId,
                        tipo = esTraslado ? nsj.dltz(14234) : nsj.dltz(14233),
                        error = nsj.dltz(11348) + orig.Folio + nsj.dltz(14323) + existente.Folio + nsj.dltz(14324)
                    });

                var items = await Despacho.PartidasCfdiOriginalAsync(cn, orig.DocumentId, 0);
                if (items.Count == 0)
                    return BadRequest(new { ok = false, error = nsj.dltz(14325) });

                // Transfers carry no payment method or form; for sales, blank values fall back to
                // fixed defaults and other values are trimmed.
                string metodoPago = esTraslado ? "" : string.IsNullOrWhiteSpace(orig.MetodoPago) ? nsj.dltz(9792) : orig.MetodoPago.Trim();
                string formaPago = esTraslado ? "" : string.IsNullOrWhiteSpace(orig.FormaPago) ? nsj.dltz(11776) : orig.FormaPago.Trim();
                string usoCfdi = esTraslado ? nsj.dltz(11637) : string.IsNullOrWhiteSpace(orig.Uso) ? nsj.dltz(11827) : orig.Uso.Trim();
                // For example, items of 2 × 150.5 and 1 × 99 give 400; the rounded value is sent
                // as total only for sales, and transfers send 0.
                double subtotal = (double)items.Sum(i => i.Cantidad * i.Precio);

                var solicitud = new
                {
                    documentId = 0L,
                    clienteId = orig.BusinessEntityId,
                    titulo = nsj.dltz(14326) + orig.Folio,
                    comments = nsj.dltz(14327) + orig.Uuid,
                    ordenCompra = "",
                    moduleId = orig.ModuleId,
                    total = esTraslado ? 0d : Math.Round(subtotal, 2),
                    serie = "",
                    moneda = nsj.dltz(3089),
                    tipoCambio = 1d,
                    metodoPago,
                    formaPago,
                    usoCfdi,
                    sourceDocumentId = 0L,
                    productos = items.Select(i => ProductoDeOrigen(i, esTraslado)).ToList(),
                };

                // A nonpositive Id means creation failed, and its error text is returned to the
                // caller unchanged.
                var (nuevoId, errorCrear) = await CrearEnBridgeAsync(solicitud);
                if (nuevoId <= 0) return BadRequest(new { ok = false, error = errorCrear });

                // An exception in these follow-up steps reaches the catch below and yields a 500
                // response after the new document already exists.
                if (esTraslado)
                    await AjustarTrasladoAsync(cn, nuevoId);
                await Despacho.RelacionarSustitucionAsync(cn, nuevoId, orig.DocumentId, orig.Uuid, 0);
                string folio = await Despacho.FolioCartaPorteAsync(cn, nuevoId, 3);

                _logger.LogInformation(nsj.dltz(14328), nuevoId, orig.DocumentId, esTraslado ? nsj.dltz(14234) : nsj.dltz(14233));
                return Ok(new
                {
                    ok = true,
                    documentId = nuevoId,
                    folio,
                    tipo = esTraslado ? nsj.dltz(14234) : nsj.dltz(14233),
                    uuidOriginal = orig.Uuid,
                    folioOriginal = orig.Folio
                });
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, nsj.dltz(14329), req.DocumentId);
                return StatusCode(500, new { ok = false, error = nsj.dltz(14330) });
            }
        }
        finally
        {
            // cnLock is still null when validation returned early, so there is nothing to release.
            if (cnLock != null)
            {
                try
                {
                    // Release errors are swallowed so they cannot replace the response already
                    // chosen; the connection is disposed either way.
                    if (candadoTomado != null)
                        await Despacho.LiberarSesionCartaPorteAsync(cnLock, candadoTomado, 1);
                }
                catch
                {
                }
                await cnLock.DisposeAsync();
            }
        }
    }

    /// <summary>
    /// Da de baja una ubicación por su Id.
    /// </summary>
    [HttpPost("baja-ubicacion")]
    public async Task<IActionResult> BajaUbicacion([FromBody] CpUbicBajaReq req, [FromServices] IConnectionStringAccessor ecp)
    {
        if (req == null || req.Id <= 0) return BadRequest(new { ok = false, error = nsj.dltz(14331) });
        try
        {
            using var cn = new SqlConnection(ecp.GetConexionIBC());
            var del = await Despacho.BajaUbicacionCartaPorteAsync(cn, req.Id, 3);
            // A zero count means no row matched the Id; the success log records the user name, or
            // an empty string when there is none.
            if (del == 0) return NotFound(new { ok = false, error = nsj.dltz(14332) });
            _logger.LogInformation(nsj.dltz(14333), req.Id, User?.Identity?.Name ?? "");
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, nsj.dltz(14334), req.Id);
            return StatusCode(500, new { ok = false, error = nsj.dltz(14335) });
        }
    }
}
