/*
 * Handles a POST that creates one sales document of one of two accepted types. The request type is
 * checked first, and one type is handed off whole to CrearFacturaFleteAsync. For the other type,
 * the code resolves a module id and a customer. It builds the lines from the source document's
 * stored lines or from the request's goods. When a source document is given, it takes a named lock
 * on a second connection and refuses if a document already exists for it. The lock is released in
 * the outer finally on every exit path.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    /// <summary>
    /// Returns 400 for bad input, 409 for lock or duplicate conflicts, and 200 with the new id and
    /// folio on success. Any unexpected exception becomes a logged error status.
    /// </summary>
    [NonAction] // its route is in the hidden table nsj
    public async Task<IActionResult> CrearDoc([FromBody] CpCrearDocReq req, [FromServices] IConnectionStringAccessor conexiones)
    {
        if (req == null) return BadRequest(new { ok = false, error = nsj.dltz(12561) });
        // A null Tipo falls back to a fixed value, and trimming plus lowercasing makes the match
        // ignore case and surrounding spaces.
        string tipo = (req.Tipo ?? nsj.dltz(99)).Trim().ToLowerInvariant();
        if (tipo != nsj.dltz(14233) && tipo != nsj.dltz(14234))
        {
            return BadRequest(new { ok = false, error = nsj.dltz(14235) });
        }

        // These stay outside the inner try so the outer finally can still release the lock after a
        // return or an exception.
        SqlConnection? lockConn = null;
        string? lockName = null;
        try
        {
            try
            {
                // Main connection for lookups and post-creation steps. The lock lives on its own
                // connection.
                using var conn = new SqlConnection(conexiones.GetConexionIBC());
                await conn.OpenAsync();
                CpSrcDocRow? src = null;
                // A SourceDocumentId of zero or less means no source document, and the lines then
                // come from req.Mercancias.
                if (req.SourceDocumentId > 0)
                {
                    src = await BuscarDocOrigenAsync(conn, req.SourceDocumentId);
                    if (src == null)
                        return BadRequest(new { ok = false, error = nsj.dltz(14236) });
                }
                if (tipo == nsj.dltz(14233))
                {
                    // For this type, the module, customer and duplicate checks below are skipped
                    // here.
                    return await CrearFacturaFleteAsync(conn, req, src);
                }
                int moduleId = await ObtenerModuleIdAsync(conn);
                if (moduleId <= 0)
                {
                    return BadRequest(new { ok = false, error = nsj.dltz(14237) });
                }
                // A customer id in the request wins over the source document's entity. An explicit
                // id that doesn't exist fails rather than falling back to the default.
                long beid = req.ClienteBeid > 0 ? req.ClienteBeid : (src?.BusinessEntityId ?? 0);
                if (beid > 0 && !await ClienteExisteAsync(conn, beid))
                {
                    return BadRequest(new { ok = false, error = nsj.dltz(14238) });
                }
                if (beid <= 0)
                {
                    beid = await LeerClienteInternoDefaultAsync(conn);
                    if (beid <= 0)
                    {
                        return BadRequest(new { ok = false, error = nsj.dltz(14239) });
                    }
                }

                List<CpPartidaRow> partidasDoc;
                if (src != null)
                {
                    partidasDoc = await CargarPartidasAsync(conn, src.DocumentId);
                    if (partidasDoc.Count == 0)
                    {
                        return BadRequest(new { ok = false, error = nsj.dltz(14240) });
                    }
                    // Every copied line must carry a positive price, or the whole request is
                    // refused.
                    if (partidasDoc.Any(p => p.Precio <= 0m))
                    {
                        return BadRequest(new { ok = false, error = nsj.dltz(14241) });
                    }
                }
                else
                {
                    // Null entries and entries with a blank key are dropped, and the list is
                    // capped at a fixed count before any lookup.
                    var mercancias = (req.Mercancias ?? new List<CpCrearDocMerc>())
                        .Where(m => m != null && !string.IsNullOrWhiteSpace(m.BienesTransp))
                        .Take((int)nsh.dltr(2949))
                        .ToList();
                    if (mercancias.Count == 0)
                    {
                        return BadRequest(new { ok = false, error = nsj.dltz(14242) });
                    }
                    partidasDoc = new List<CpPartidaRow>();
                    var sinProducto = new List<string>();
                    bool valorInvalido = false;
                    foreach (var merc in mercancias)
                    {
                        string clave = merc.BienesTransp.Trim();
                        int maxClave = (int)nsh.dltr(46);
                        // Keys longer than the limit are cut before lookup, so two long keys
                        // sharing a prefix resolve to the same product.
                        if (clave.Length > maxClave)
                        {
                            clave = clave.Substring(0, maxClave);
                        }
                        var prod = await BuscarProductoPorClaveAsync(conn, clave);
                        if (prod == null)
                        {
                            // Each missing key is recorded once. All goods are processed first, so
                            // the error can list every missing key together.
                            if (!sinProducto.Contains(clave))
                            {
                                sinProducto.Add(clave);
                            }
                        }
                        else
                        {
                            // A non-positive quantity counts as 1.
                            decimal cantidad = merc.Cantidad > 0m ? merc.Cantidad : 1m;
                            if (merc.Valor <= 0m)
                            {
                                valorInvalido = true;
                            }
                            else
                            {
                                string descripcion = (merc.Descripcion ?? "").Trim();
                                partidasDoc.Add(new CpPartidaRow
                                {
                                    ProductId = prod.ProductId,
                                    Cantidad = cantidad,
                                    Descripcion = descripcion.Length > 0 ? descripcion : prod.Nombre ?? "",
                                    Precio = Math.Round(merc.Valor / cantidad, 6)
                                });
                            }
                        }
                    }
                    // A bad value is reported ahead of missing products when both occur.
                    if (valorInvalido)
                    {
                        return BadRequest(new { ok = false, error = nsj.dltz(14243) });
                    }
                    if (sinProducto.Count > 0)
                    {
                        return BadRequest(new { ok = false, error = nsj.dltz(14244) + string.Join(nsj.dltz(3701), sinProducto) + nsj.dltz(14245) });
                    }
                }

                if (src != null)
                {
                    lockConn = new SqlConnection(conexiones.GetConexionIBC());
                    await lockConn.OpenAsync();
                    // The lock name is per source document, so only requests for the same source
                    // wait on each other. Requests without a source never lock.
                    string nombreLock = nsj.dltz(14246) + src.DocumentId.ToString();
                    // A negative result means the lock wasn't obtained. lockName stays null, so
                    // the finally won't try to release it.
                    if (await AdquirirLockAsync(lockConn, nombreLock) < 0)
                    {
                        return Conflict(new { ok = false, error = nsj.dltz(14247) });
                    }
                    lockName = nombreLock;
                    // The duplicate check runs while the lock is held, and the lock stays held
                    // through creation. Two concurrent requests therefore can't both pass it.
                    var existente = await BuscarDocExistenteAsync(lockConn, src.DocumentId, moduleId);
                    if (existente != null)
                    {
                        return Conflict(new
                        {
                            ok = false,
                            existenteId = existente.DocumentId,
                            error = $"{nsj.dltz(14248)}{existente.Folio}{nsj.dltz(14249)}{src.Folio}{nsj.dltz(14250)}"
                        });
                    }
                }

                // A docId of zero or less means creation failed, and the returned error text is
                // passed straight to the caller.
                var (docId, error) = await CrearEnBridgeAsync(new
                {
                    documentId = 0L,
                    clienteId = beid,
                    titulo = src != null ? nsj.dltz(14252) + src.Folio : nsj.dltz(14251),
                    comments = "",
                    ordenCompra = "",
                    moduleId = moduleId,
                    total = BitConverter.Int64BitsToDouble(nsh.dltr(3225)),
                    serie = "",
                    moneda = nsj.dltz(3089),
                    tipoCambio = BitConverter.Int64BitsToDouble(nsh.dltr(3764)),
                    metodoPago = "",
                    formaPago = "",
                    usoCfdi = nsj.dltz(11637),
                    sourceDocumentId = src?.DocumentId ?? 0L,
                    productos = partidasDoc.Select(p => new
                    {
                        productoId = p.ProductId,
                        cantidad = (double)p.Cantidad,
                        precio = (double)p.Precio,
                        descripcion = p.Descripcion ?? "",
                        usarDescripcion = !string.IsNullOrWhiteSpace(p.Descripcion),
                        objetoImpuesto = nsj.dltz(11783)
                    }).ToList()
                });
                if (docId <= 0)
                {
                    return BadRequest(new { ok = false, error });
                }

                // These run on the main connection after the new document exists. The folio is
                // read only after the adjustment.
                await AjustarTrasladoAsync(conn, docId);
                string folio = await LeerFolioAsync(conn, docId);
                _logger.LogInformation(nsj.dltz(14253), docId, src?.DocumentId ?? 0L, beid);
                return Ok(new { ok = true, documentId = docId, tipo = nsj.dltz(14234), folio });
            }
            catch (Exception ex)
            {
                // Logs the exception with the normalized type, and the caller gets a generic error
                // body.
                _logger.LogError(ex, nsj.dltz(14254), tipo);
                return StatusCode((int)nsh.dltr(5341), new { ok = false, error = nsj.dltz(14255) });
            }
        }
        finally
        {
            if (lockConn != null)
            {
                // Release failures are swallowed so the connection is still disposed.
                try
                {
                    if (lockName != null)
                    {
                        await LiberarLockAsync(lockConn, lockName);
                    }
                }
                catch
                {
                }
                await lockConn.DisposeAsync();
            }
        }
    }
}
