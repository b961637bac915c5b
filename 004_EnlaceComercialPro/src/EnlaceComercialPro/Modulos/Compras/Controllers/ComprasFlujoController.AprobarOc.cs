/*
 * Approves a purchase order in a single SQL transaction. It reads the order id from the JSON body
 * and checks the authorization schema. Then it takes a lock and loads the pending authorization.
 * Approval requires zero pending levels and an existing order; it then links the order's
 * requisitions, confirms the order and commits. Business refusals roll back and return 200 with ok
 * false, while unexpected exceptions are logged and become a 500.
 */
using System.ComponentModel.DataAnnotations;
using System.Security.Claims;
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Fiscal;

using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    [HttpPost("aprobar")]
    [HttpPost("aprobar-oc")]
    public async Task<IActionResult> AprobarOcCompra([FromBody] JsonElement body)
    {
        try
        {
            // A missing property or a non-number value such as the string "42" yields 0, which the
            // next check rejects; a fractional number such as 4.5 makes GetInt64 throw, which the
            // outer catch turns into a 500.
            long oc = body.TryGetProperty("id_orden_compra", out JsonElement a) && a.ValueKind == JsonValueKind.Number ? a.GetInt64() : 0;
            if (oc <= 0)
                return BadRequest(new { ok = false, error = "id_orden_compra requerido" });

            using SqlConnection cn = new SqlConnection(_connectionString);
            await cn.OpenAsync();
            // The schema check runs before any transaction exists, so it is passed a null
            // transaction.
            if (!await AutorizacionSchemaOkAsync(cn, null))
                return AutSchemaFaltaResult();

            using SqlTransaction tx = cn.BeginTransaction();
            try
            {
                // The lock comes before every read and write so they all run under it; a failed
                // lock returns ok false instead of an error status, so the caller can retry.
                bool locked = await LockAutorizacionAsync(cn, tx, oc);
                if (!locked)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "Solicitud demasiado concurrida. Espera un momento y vuelve a intentarlo." });
                }

                dynamic? autorizacion = await ObtenerAutorizacionPendienteAsync(cn, tx, oc);
                if (autorizacion == null)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "No hay una entrada pendiente de aprobar" });
                }

                // The authorization id is taken from the dynamic row and used later when linking
                // the direct requisition.
                long idAutorizacion = Convert.ToInt64(autorizacion.id_autorizacion);

                // Any count above zero blocks approval.
                int pend = await ContarNivelesPendientesAsync(cn, tx, oc);
                if (pend > 0)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "No hay órdenes pendientes en este nivel" });
                }

                dynamic? orden = await ObtenerOrdenCompraAsync(cn, tx, oc);
                if (orden == null)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "Usuario inválido" });
                }

                // The direct requisition link is optional and is skipped when the order has none.
                if (orden.id_requisicion != null)
                {
                    long idRequisicion = Convert.ToInt64(orden.id_requisicion);
                    await VincularRequisicionAsync(cn, tx, idRequisicion, oc, idAutorizacion);
                }

                // Extra requisition ids come from a CSV column; an empty list skips the bulk link.
                List<long> ids = ParseIdsCsv((string)orden.requisiciones_csv);
                if (ids.Count > 0)
                    await VincularRequisicionesAsync(cn, tx, ids, oc);

                // Confirmation comes last, so it is committed only together with the links.
                await ConfirmarOrdenCompraAsync(cn, tx, oc);

                tx.Commit();
                return Ok(new { ok = true });
            }
            catch
            {
                // The rollback is wrapped so that its own failure cannot replace the original
                // exception rethrown below.
                try { tx.Rollback(); } catch { /* ya revertido */ }
                throw;
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "AprobarOcCompra");
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Error al aprobar la orden" });
        }
    }
}
