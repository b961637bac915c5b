/*
 * Turns the pending lines of an authorized or partial requisition into one purchase order per
 * supplier. GenerarOrdenes opens a connection, checks that the requisition table exists, takes a
 * per-requisition lock, and loads the header and lines. For each supplier group it builds a
 * payload, passes it to CrearOrdenCore, logs the outcome, and links the lines when an order is
 * created. It then recounts pending lines and calls MarcarReqSurtidaAsync when none remain.
 * GuardarTimbreAsync stores stamp data for a document at most once.
 */
using System.Security.Claims;
using System.Security.Cryptography;
using System.Text;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Services;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>
/// Flujo operativo de compras (Requisiciones de compra) y creación de la
/// Orden de Compra por proveedor a partir de las líneas pendientes.
/// </summary>
public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>
    /// Genera una Orden de Compra por cada proveedor con líneas pendientes de la
    /// requisición. Un candado por requisición evita ejecuciones simultáneas.
    /// </summary>
    [HttpPost("requisiciones/{id:int}/generar-oc")]
    public async Task<IActionResult> GenerarOrdenes(int id)
    {
        using var db = new SqlConnection(_connectionString);
        // Set only after the lock is acquired, so the finally block releases only a lock this call
        // holds; returns before that point skip the release.
        var candadoTomado = false;
        // The lock name is per requisition, e.g. id 17 gives "compras-req-oc-17", so runs on
        // different requisitions do not block each other.
        var candado = "compras-req-oc-" + id.ToString();
        try
        {
            try
            {
                await db.OpenAsync();
                if (!await TablaReqAsync(db))
                    return SinTablaReq();

                // A negative result means the lock was not obtained, and the caller gets 409
                // instead of a second concurrent run.
                if (await TomarCandadoAsync(db, candado) < 0)
                    return Conflict(new { mensaje = "La requisición ya se está procesando." });
                candadoTomado = true;

                var req = await CargarReqAsync(db, id);
                if (req == null)
                    return NotFound(new { mensaje = "Requisición no encontrada." });

                // Only the exact states "Autorizada" and "Parcial" may generate orders.
                if (req.Estado != "Autorizada" && req.Estado != "Parcial")
                    return Conflict(new { mensaje = "La requisición no está autorizada." });

                var lineas = await CargarLineasReqAsync(db, id);
                // When no line passes PorGenerar, the 409 message tells apart a partial
                // requisition whose pending lines are already covered from one with nothing ready.
                if (!lineas.Any(PorGenerar))
                {
                    var mensaje = req.Estado == "Parcial"
                        ? "Las líneas pendientes ya tienen orden de compra."
                        : "La requisición no tiene líneas listas para generar orden de compra.";
                    return Conflict(new { mensaje });
                }

                var resultados = new List<object>();
                // Each supplier among the ready lines yields one order request, so a requisition
                // with three suppliers makes three calls to CrearOrdenCore.
                foreach (var grupo in lineas.Where(PorGenerar).GroupBy(l => l.ProveedorID.Value))
                {
                    var payload = new Dictionary<string, object>
                    {
                        ["proveedorId"] = grupo.Key,
                        ["idPlanta"] = req.IdPlanta,
                        ["planta"] = req.Planta ?? "",
                        ["observaciones"] = ("Requisición " + req.Menu + " #" + id.ToString()).Trim(),
                        ["renglones"] = grupo.Select(l => new
                        {
                            productoId = l.ProductID,
                            cantidad = l.CantidadCompra,
                            precio = l.PrecioCompra,
                            tasaIva = l.TasaIva.GetValueOrDefault(),
                            descripcion = l.Insumo
                        }).ToList()
                    };
                    // The almacenId key is present only for a positive DepotID.
                    if (req.DepotID > 0)
                        payload["almacenId"] = req.DepotID;

                    var firma = string.Join(",", grupo
                        .OrderBy(l => l.LineaID)
                        .Select(l => l.LineaID.ToString() + ":" + l.OcDocumentId.GetValueOrDefault().ToString()));
                    var huella = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(firma))).Substring(0, 16);
                    // The key has the form "REQ17:42:" plus the first 16 hex characters of the
                    // SHA-256 of the signature. A retry over the same lines for the same supplier
                    // repeats the key, while a change in those lines or their order links changes
                    // it.
                    payload["idempotencia"] = string.Concat(new[]
                    {
                        "REQ", id.ToString(), ":", grupo.Key.ToString(), ":", huella
                    });

                    var respuesta = await CrearOrdenCore(JsonSerializer.SerializeToElement(payload));
                    var (ok, error, json) = InfoResultado(respuesta);
                    // The order id is read from whichever of ocId, documentId or docId the
                    // response carries, and the attempt is logged whether it succeeded or not.
                    var ocId = JsonLong(json, new[] { "ocId", "documentId", "docId" });
                    await BitacoraDeResultadoAsync("CrearOrdenDesdeReq", respuesta, ocId, ocId, JsonDec(json, new[] { "total" }), null);

                    // A failure for one supplier is recorded in the results and the loop continues
                    // with the remaining suppliers.
                    if (ok && ocId > 0)
                    {
                        var lineaIds = grupo.Select(l => l.LineaID).ToList();
                        await LigarLineasOcAsync(db, ocId, lineaIds);
                        var folio = await FolioOcAsync(db, ocId);
                        resultados.Add(new
                        {
                            proveedor = grupo.First().Proveedor,
                            ok = true,
                            ocId,
                            folio,
                            renglones = lineaIds.Count
                        });
                    }
                    else
                    {
                        _logger.LogWarning("No se generó la OC de la requisición {ReqId} para el proveedor {ProveedorId}: {Error}",
                            id, grupo.Key, error);
                        resultados.Add(new
                        {
                            proveedor = grupo.First().Proveedor,
                            ok = false,
                            error = string.IsNullOrWhiteSpace(error) ? "No se pudo crear la orden de compra." : error
                        });
                    }
                }

                // Pending lines are recounted from the database after every group, so the response
                // reports ok only when all lines are covered.
                var pendientes = await ContarPendientesAsync(db, id);
                if (pendientes == 0)
                    await MarcarReqSurtidaAsync(db, id, UsuarioActual);

                return Ok(new { ok = pendientes == 0, pendientes, resultados });
            }
            catch (Exception ex)
            {
                // Any exception becomes a 500, and the finally block still releases the lock.
                _logger.LogError(ex, "Error al generar las órdenes de compra de la requisición {ReqId}", id);
                return StatusCode(500, new { mensaje = "Error interno al generar las órdenes de compra." });
            }
        }
        finally
        {
            if (candadoTomado)
            {
                // Errors while releasing are swallowed so they cannot replace the response already
                // chosen.
                try
                {
                    await LiberarCandadoAsync(db, candado);
                }
                catch
                {
                }
            }
        }
    }

    /// <summary>
    /// Guarda los datos del timbre de un documento si trae UUID y aún no existe registro.
    /// </summary>
    private static async Task GuardarTimbreAsync(long docId, DatosTimbre c, SqlConnection db)
    {
        // Nothing is stored without a positive document id and a non-blank UUID.
        if (docId <= 0 || string.IsNullOrWhiteSpace(c.Uuid))
            return;

        // Because of this existence check, repeated calls for the same document insert only once.
        if (await ExisteTimbreAsync(db, docId))
            return;

        // The UUID is stored in upper case so stored values share one letter case.
        await InsertarTimbreAsync(db, new
        {
            DocumentID = docId,
            UUID = c.Uuid.ToUpper(),
            RFC = c.Rfc,
            Serie = c.Serie,
            Folio = c.Folio,
            UsoCFDI = c.UsoCfdi,
            MetodoPago = c.MetodoPago,
            FormaPago = c.FormaPago,
            LugarExp = c.LugarExp,
            FechaCert = c.FechaCert,
            NoCertEmisor = c.NoCertEmisor,
            NoCertSAT = c.NoCertSat,
            Cert = c.Cert,
            Sello = c.Sello,
            SelloSAT = c.SelloSat,
            SelloCFD = c.SelloCfd
        });
    }
}
