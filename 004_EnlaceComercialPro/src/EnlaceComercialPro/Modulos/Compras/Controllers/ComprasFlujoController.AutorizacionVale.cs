/*
 * Authorizes payment of a purchase. It validates the request body and the session user, then
 * inside one SQL transaction checks the purchase, blocks the user who captured it, and applies a
 * two-level approval when the balance exceeds a configured threshold. Business conflicts roll back
 * and answer 200 with ok false, while bad input answers 400. Once approved, it creates or updates
 * the payment, links requisitions, marks them paid and saves the authorization record with the
 * merged related ids before committing. Any exception rolls back, is logged and becomes a 500.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    /// <summary>
    /// Autoriza el pago de una compra. Cuando el monto supera el umbral de doble autorización,
    /// la primera decisión queda registrada y el pago espera la autorización de un segundo usuario.
    /// Los conflictos de negocio se responden HTTP 200 con <c>{ ok: false, error }</c>.
    /// </summary>
    [NonAction]
    public async Task<IActionResult> AutorizacionVale([FromBody] JsonElement body)
    {
        try
        {
            // A missing, non-numeric or non-positive id becomes 0 and is rejected with 400.
            // GetInt64 throws for a number that is not a whole long, such as 1.5, and that reaches
            // the outer catch as a 500.
            var cotizacionId = body.TryGetProperty("cotizacionId", out var idProp) && idProp.ValueKind == JsonValueKind.Number ? idProp.GetInt64() : 0L;
            if (cotizacionId <= 0) return BadRequest(new { ok = false, error = "Cotización inválida." });

            var fechaTexto = !body.TryGetProperty("fecha", out var fechaProp) || fechaProp.ValueKind != JsonValueKind.String
                ? ""
                : fechaProp.GetString() ?? "";
            // Parsing uses the invariant culture, so a form like yyyy-MM-dd is read the same
            // whatever the server culture.
            if (!DateTime.TryParse(fechaTexto, CultureInfo.InvariantCulture, DateTimeStyles.None, out var fecha))
                return BadRequest(new { ok = false, error = "Fecha inválida." });
            // Any time part is dropped, so only the calendar day is stored and echoed back.
            fecha = fecha.Date;

            var comentario = !body.TryGetProperty("comentario", out var comentarioProp) || comentarioProp.ValueKind != JsonValueKind.String
                ? ""
                : comentarioProp.GetString() ?? "";
            // A longer comment is cut to 500 characters rather than rejected.
            if (comentario.Length > 500) comentario = comentario[..500];   // tope del BD

            var usuario = User?.Identity?.Name ?? "";
            usuario = usuario.Trim();
            // The name is trimmed and cut to 50 characters before the empty check, so a
            // whitespace-only name is refused here.
            if (usuario.Length > 50) usuario = usuario.Substring(0, 50);
            if (string.IsNullOrWhiteSpace(usuario)) return StatusCode(500, new { ok = false, error = "Sesión sin usuario." });

            using var cx = new SqlConnection(_connectionString);
            await cx.OpenAsync();
            // The schema check runs before the transaction is opened, which is why it is passed a
            // null transaction.
            if (!await AutorizacionSchemaOkAsync(cx, null)) return AutSchemaFaltaResult();
            using var tx = cx.BeginTransaction();
            try
            {
                // Every early exit below rolls back explicitly before returning, so the
                // transaction is never left open.
                if (!await LockAutorizacionAsync(cx, tx, cotizacionId))
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "La compra ya no está vigente o el flujo no es Opción 1." });
                }

                dynamic compra = await QueryCompraAsync(cx, tx, cotizacionId, SaldoRealSql(""));
                if (compra == null)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "La compra no existe." });
                }
                if (Convert.ToInt32(compra.Futura) == 1)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "La compra es futura; no admite pago." });
                }

                decimal total = Convert.ToDecimal(compra.ImporteTotal1);
                // The amount to pay is the real balance rounded to cents. Anything under 0.01
                // means nothing is owed.
                decimal monto = Math.Round(Convert.ToDecimal(compra.SaldoReal), 2);
                DateTime fechaReg = (DateTime)compra.FechaReg;
                long proveedorId = Convert.ToInt64(compra.ProveedorId);
                if (monto < 0.01m)
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "La compra no tiene monto por pagar." });
                }

                var capturistaUsuario = await ObtenerUsuarioCapturaAsync(cx, tx, cotizacionId);
                // This check runs before the threshold logic, so the capturing user is refused at
                // either approval level.
                if (MismoUsuario(capturistaUsuario, usuario))
                {
                    tx.Rollback();
                    return Ok(new { ok = false, error = "El usuario que capturó la compra no puede aprobarla." });
                }

                dynamic autorizacion = await LeerAutorizacionPagoAsync(cx, tx, cotizacionId);
                string estatus = (string)autorizacion?.Estatus ?? "";
                string primerAutorizador = (string)autorizacion?.UsuarioAutoriza1;
                // With no authorization record these stay null, and the status is treated as
                // empty.
                long? pagoId = autorizacion?.PagoId != null ? Convert.ToInt64(autorizacion.PagoId) : null;
                bool? pagoCreadoPrevio = autorizacion?.PagoCreado != null ? Convert.ToBoolean(autorizacion.PagoCreado) : null;
                string relacionadosCsv = (string)autorizacion?.RelacionadosIds;

                var umbral = await LeerUmbralDobleAutorizacionAsync(cx, tx);
                // A threshold of 0 or less disables double authorization, and an "Autorizada"
                // status skips it. Example: with threshold 10000, amount 15000 and no record, the
                // first call stores a first approval and commits. A later call by another user
                // finds "PendienteSegunda" with a stored first approver and falls through to the
                // payment.
                if (umbral > 0m && monto > umbral && estatus != "Autorizada")
                {
                    if (estatus != "PendienteSegunda" || string.IsNullOrWhiteSpace(primerAutorizador))
                    {
                        await RegistrarPrimeraAutorizacionAsync(cx, tx, cotizacionId, fecha, monto, usuario, NullIfEmpty(comentario));
                        tx.Commit();
                        return Ok(new { ok = true, pendienteSegunda = true, fechaPago = fecha.ToString("yyyy-MM-dd"), mensaje = "Primera autorización registrada; el pago requiere una segunda autorización." });
                    }
                    if (MismoUsuario(primerAutorizador, usuario))
                    {
                        tx.Rollback();
                        return Ok(new { ok = false, error = "Un mismo usuario no puede autorizar ambos niveles." });
                    }
                }

                // Example: an amount of 250 against a total of 1000 gives 25.0000. A balance above
                // the total is capped at 100, and a zero total counts as 100.
                var porcentaje = total > 0m ? Math.Min(100m, Math.Round(monto * 100m / total, 4)) : 100m;
                long? pagoVigenteId = null;
                var pagoCreado = pagoCreadoPrevio.GetValueOrDefault();
                // A stored payment id is reused only if the lookup still returns it for this
                // purchase. Otherwise a new payment is created and flagged as created.
                if (pagoId.HasValue)
                    pagoVigenteId = await BuscarPagoVigenteAsync(cx, tx, pagoId.Value, cotizacionId);
                if (!pagoVigenteId.HasValue)
                {
                    pagoVigenteId = await CrearPagoAsync(cx, tx, cotizacionId, fecha, porcentaje, monto, proveedorId, fechaReg);
                    pagoCreado = true;
                }
                else
                {
                    await ActualizarPagoAsync(cx, tx, pagoVigenteId.Value, fecha, monto, porcentaje);
                }

                List<long> ligados = await LigarRqsPagoAsync(cx, tx, cotizacionId, pagoVigenteId.Value);
                if (ligados.Count > 0)
                    await MarcarRqsPagadasAsync(cx, tx, ligados, cotizacionId, proveedorId);

                // Previously related ids come first, then newly linked ones, with duplicates
                // removed. An empty result is stored as null.
                var relacionados = ParseIdsCsv(relacionadosCsv).Concat(ligados).Distinct().ToList();
                var relacionadosFinal = relacionados.Count > 0 ? string.Join(",", relacionados) : null;
                await GuardarAutorizacionPagoAsync(cx, tx, cotizacionId, fecha, monto, usuario, NullIfEmpty(comentario), pagoVigenteId.Value, pagoCreado, relacionadosFinal);
                tx.Commit();

                return Ok(new { ok = true, fechaPago = fecha.ToString("yyyy-MM-dd"), monto });
            }
            catch
            {
                // A failing rollback is swallowed so that the original exception is rethrown
                // unchanged.
                try
                {
                    tx.Rollback();
                }
                catch
                {
                }
                throw;
            }
        }
        catch (Exception ex)
        {
            // Exception details go only to the log, and the client gets a generic message.
            _logger.LogError(ex, "[ComprasFlujoController.AutorizacionVale] Error inesperado.");
            return StatusCode(500, new { ok = false, error = "No se pudo autorizar el vale." });
        }
    }
}
