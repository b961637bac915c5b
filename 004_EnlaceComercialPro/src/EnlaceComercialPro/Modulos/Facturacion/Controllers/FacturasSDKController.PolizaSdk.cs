/*
 * Exposes an internal endpoint that returns an accounting voucher and its transactions for a
 * document, plus helpers to record a PDF path, check whether a document can be stamped, and sync a
 * voucher into accounting. The sync helper runs its checks, the cross-database sync and the lock
 * release in a fixed order on one caller-supplied connection. Each of the other members opens and
 * disposes its own connection.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Data;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    /// <summary>Devuelve la póliza SDK de un documento junto con sus transacciones.</summary>
    [HttpGet("{documentId:long}/poliza-sdk")]
    public async Task<IActionResult> ObtenerPolizaDocumento(long documentId)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            dynamic poliza = await db.ObtenerPolizaSdkAsync(documentId);
            if (poliza == null)
                return Ok(new { success = false, message = "Póliza no encontrada." });

            // The transactions are looked up by the voucher's IdPoliza, not by documentId. Because
            // poliza is dynamic, a value that cannot be cast to long fails only at runtime, and
            // the catch below turns that into a 500.
            var transacciones = await db.ObtenerTransaccionesPolizaAsync((long)poliza.IdPoliza);
            return Ok(new { success = true, poliza, transacciones });
        }
        catch (Exception ex)
        {
            // The exception is logged with the request context, while the client gets only a
            // generic message.
            LogHelper.LogError(HttpContext, ex, "FacturasSDK.Get", "Error al obtener la póliza del documento.");
            return StatusCode(500, new { success = false, message = "Error interno al procesar la solicitud." });
        }
    }

    /// <summary>Sincroniza la póliza hacia Contabilidad bajo un bloqueo por póliza; el bloqueo se libera siempre al terminar.</summary>
    private async Task<object> SincronizarPolizaConBloqueoAsync(SqlConnection db, long polizaId, string cid)
    {
        // The connection is opened only if it is closed, so a caller's already-open connection is
        // reused. Acquiring the lock, reading the voucher and releasing the lock all run on this
        // same connection.
        if (db.State != ConnectionState.Open)
            await db.OpenAsync();

        var bloqueo = await db.AdquirirBloqueoPolizaAsync(polizaId);
        // A negative result means the lock was not obtained. This return comes before the try, so
        // the finally never releases a lock this call does not hold.
        if (bloqueo < 0)
            return new { success = false, polizaId, error = "La póliza está siendo procesada por otro proceso." };

        try
        {
            dynamic poliza = await db.ObtenerPolizaSdkAsync(polizaId);
            if (poliza == null)
                return new { success = false, polizaId, error = "Póliza no encontrada." };
            // A voucher already linked to an accounting voucher is refused before any sync is
            // attempted.
            if (poliza.IdPolizaContab != null)
                return new { success = false, polizaId, error = "La póliza ya tiene una póliza contable asociada." };

            // The sync receives the connection string rather than db, and it runs while this
            // connection still holds the lock.
            var resultado = await CrossDbSyncService.SincronizarPolizaAsync(_connectionString, polizaId, _logger, User?.Identity?.Name);
            if (resultado.Ok)
            {
                _logger.LogInformation("{Cid} póliza {IdPoliza} sincronizada (póliza contable {ContabPolizaId}, folio {Folio}).",
                    cid, polizaId, resultado.ContabPolizaId, resultado.Folio);
                return new { success = true, polizaId, guid = resultado.Guid, marcada = true };
            }
            // A voucher that was already synced counts as success, but with a null guid.
            if (resultado.YaSincronizada)
            {
                _logger.LogInformation("{Cid} póliza {IdPoliza} ya estaba sincronizada.", cid, polizaId);
                return new { success = true, polizaId, guid = (string?)null, marcada = true };
            }

            _logger.LogWarning("{Cid} no se pudo sincronizar la póliza {IdPoliza} (HTTP {HttpStatus}): {Error}",
                cid, polizaId, resultado.HttpStatusHint, resultado.Error);
            return new { success = false, polizaId, httpStatus = resultado.HttpStatusHint, error = resultado.Error ?? "Error desconocido al sincronizar." };
        }
        finally
        {
            // A failed release is only logged, so it cannot replace the result or exception
            // already leaving the try block.
            try
            {
                await db.LiberarBloqueoPolizaAsync(polizaId);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "{Cid} no se pudo liberar el bloqueo de la póliza {IdPoliza}.", cid, polizaId);
            }
        }
    }

    private async Task ActualizarPdfPathAsync(long docId, string pdfPath)
    {
        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.ActualizarPdfPathCfdiDatosAsync(docId, pdfPath);
        }
        catch (Exception ex)
        {
            // Failures are logged and swallowed, so the caller always sees this method complete
            // normally.
            _logger.LogError(ex, "Error actualizando pdf_path para doc {DocId}", docId);
        }
    }

    /// <summary>Devuelve el motivo por el que el documento no puede procesarse, o null si puede.</summary>
    private async Task<string?> ValidarDocumentoTimbrableAsync(long documentId)
    {
        using var db = new SqlConnection(_connectionString);
        var estado = await db.ObtenerEstadoTimbradoAsync(documentId);
        // A missing Item4 is reported as not found. A value in Item1 means the document is already
        // stamped.
        if (!estado.Item4.HasValue)
            return "Documento no encontrado.";
        if (estado.Item1.HasValue)
            return "El documento ya fue timbrado.";
        // A null Item3 becomes 0, which passes this check. Only a non-blank Item2 or an Item3
        // equal to 3 rejects the document.
        if (!string.IsNullOrWhiteSpace(estado.Item2) || estado.Item3.GetValueOrDefault() == 3)
            return "El documento no está en un estado válido para timbrar.";
        return null;
    }
}
