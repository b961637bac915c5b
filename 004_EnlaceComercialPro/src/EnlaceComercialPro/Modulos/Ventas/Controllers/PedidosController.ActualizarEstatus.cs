/*
 * Changes a sales order's status inside one SQL transaction, then does follow-up work outside it.
 * The endpoint reads the order, checks company access and the requested transition, and for
 * cancellations takes locks and may cancel the linked document in the accounting system before
 * updating the row. It then writes the status log and commits. After the commit, the still-open
 * connection is reused to decide whether quote reservations are released, and the salesperson is
 * emailed. Failures in these later steps are only logged and never change the success response.
 */
using System.Net;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class PedidosController : ControllerBase
{
    [HttpPut("estatus")]
    public async Task<IActionResult> ActualizarEstatusPedido(
        [FromBody] ActualizarEstatusPedidoRequest request,
        [FromServices] ICompanyContext company,
        [FromServices] Crm.Servicios.Cotizaciones.ICotizacionPedidoService cotPedidoSvc)
    {
        // External clients are refused before any connection is opened.
        if (EsClienteExterno()) return Forbid();
        using var conn = new SqlConnection(_connectionString);
        await conn.OpenAsync();
        // Every early return below leaves the transaction uncommitted, so disposing it discards
        // any work done so far.
        using var transaction = await conn.BeginTransactionAsync();
        // These are declared outside the try because the post-commit steps (reservation release,
        // email, response) still read them.
        string cVnd = "", nombreVendedor = "", cliente = "", estatusActual = "";
        bool bajaBritevex = false;
        try
        {
            // Verificar existencia
            dynamic actual = await VentasSql.GetPedidoBasicoAsync(conn, transaction, request.IdPedido);
            if (actual == null) return NotFound(new { success = false, message = "Pedido no encontrado" });

            long idDoc = 0, folioDoc = 0, totalDoc = 0;
            int iVnd = 0;
            estatusActual = actual.Estatus as string ?? "";
            nombreVendedor = actual.Vendedor as string ?? "";
            cliente = actual.Cliente as string ?? "";
            // Each read is wrapped on its own, so a missing or non-numeric column leaves the
            // default of empty or 0 instead of aborting the request.
            try { cVnd = actual.CVENDEDOR as string ?? ""; } catch { }
            try { idDoc = (long)(actual.CIDDOCUMENTO != null ? Convert.ToInt64(actual.CIDDOCUMENTO) : 0); } catch { }
            try { folioDoc = (long)(actual.CFOLIO != null ? Convert.ToInt64(actual.CFOLIO) : 0); } catch { }
            try { totalDoc = (long)(actual.CTOTAL != null ? Convert.ToInt64(actual.CTOTAL) : 0); } catch { }
            try { iVnd = (int)(actual.IVENDEDOR != null ? Convert.ToInt32(actual.IVENDEDOR) : 0); } catch { }

            // ── Seguridad: el usuario debe tener acceso a la empresa del pedido.
            if (!TieneAccesoEmpresa(Convert.ToInt64(actual.IdEmpresa)))
                return Forbid();

            var estatusNuevo = PedidosController.CanonEstatusPedido(request.Estatus);
            if (estatusNuevo == null || !PedidosController._estatusDestinoPermitidos.Contains(estatusNuevo))
                return BadRequest(new { success = false, message = "Estatus inválido." });

            // A stored status that does not canonicalize is treated as "Activo". A cancelled order
            // is final, so it cannot be moved anywhere, even to "Cancelado" again.
            var estatusOld = PedidosController.CanonEstatusPedido(estatusActual) ?? "Activo";
            if (estatusOld == "Cancelado")
                return StatusCode(409, new { success = false, message = "El pedido está cancelado. No se puede modificar el estatus." });

            if (estatusNuevo == "Cancelado")
            {
                // Bloquear el pedido mientras se procesa la baja.
                var recursos = new[] { $"pedido_{request.IdPedido}", $"pedido_baja_{request.IdPedido}" };
                foreach (var recurso in recursos)
                {
                    if (await VentasSql.AdquirirBloqueoAsync(conn, transaction, recurso) < 0)
                        return StatusCode(409, new { success = false, message = "El pedido está siendo modificado por otro usuario. Intente de nuevo." });
                }

                // A cancellation is refused once the order has a folio, when iVnd is 3, when it
                // came from the Campo module, or when it already has a total or is past
                // "Centralizado"/"Finalizado".
                if (folioDoc > 0 || iVnd == 3)
                    return StatusCode(409, new { success = false, message = "El pedido ya tiene folio en BriteVex. No se puede cancelar." });
                if (iVnd > 0 && await TipoDocumentoModuloAsync(conn, iVnd, transaction) == (int)ModuloTiposDeDocumento.Campo)
                    return StatusCode(409, new { success = false, message = "El pedido proviene de Campo.  Su baja debe ser desde Campo." });
                if (totalDoc > 0 || estatusOld == "Centralizado" || estatusOld == "Finalizado")
                    return StatusCode(409, new { success = false, message = "El pedido no se puede dar de baja." });
            }
            else if (PedidosController.RangoEstatusPedido(estatusNuevo) < PedidosController.RangoEstatusPedido(estatusOld))
            {
                return StatusCode(409, new { success = false, message = "No se puede reeestablecer de " + estatusOld + " hacia " + estatusNuevo + "." });
            }

            // The canonical form replaces the client's spelling, so later comparisons, the update
            // and the log all see the same value.
            request.Estatus = estatusNuevo;

            // Necesitamos idDoc o folioDoc para continuar
            if (idDoc <= 0 && folioDoc <= 0 && !string.Equals(request.Estatus, "Cancelado", StringComparison.OrdinalIgnoreCase))
                return BadRequest(new { success = false, message = "Este pedido fue capturado directo en britevex, no se puede modificar su estatus." });
            if (string.Equals(request.Estatus, "Finalizado", StringComparison.OrdinalIgnoreCase) && idDoc > 0 && totalDoc <= 0 && iVnd > 0
                && await TipoDocumentoModuloAsync(conn, iVnd, transaction) == (int)ModuloTiposDeDocumento.Ventas)
                return StatusCode(409, new { success = false, message = "El pedido es exclusivo de Ventas.  Su baja debe ser desde Ventas." });

            // Para finalizar, todas las partidas deben estar surtidas.
            if (string.Equals(request.Estatus, "Finalizado", StringComparison.OrdinalIgnoreCase) && idDoc > 0)
            {
                IEnumerable<object> partidas = await VentasSql.GetPartidasPedidoBritevexAsync(conn, transaction, idDoc);
                var pendientes = new List<string>();
                foreach (dynamic p in partidas)
                {
                    double cantidad = Convert.ToDouble(p.Cantidad);
                    double surtido = Convert.ToDouble(p.Surtido);
                    if (Convert.ToInt32(p.Cancelada) == 0 && surtido < cantidad)
                        pendientes.Add(string.Format("{0} {1} ({2}): surtido {4} de {3}", p.CodigoProducto, p.NombreProducto, p.Unidad ?? "pza", cantidad, surtido));
                }
                if (pendientes.Count > 0)
                    return BadRequest(new { success = false, message = "No se puede finalizar, hay partidas pendientes de surtir: " + string.Join("; ", pendientes) });
            }

            // Only cancellations of orders owned by the Ventas module reach the external
            // cancellation. Because it happens outside the SQL transaction, a later rollback
            // cannot undo it.
            if (estatusNuevo == "Cancelado" && idDoc > 0 && iVnd > 0
                && await TipoDocumentoModuloAsync(conn, iVnd, transaction) == (int)ModuloTiposDeDocumento.Ventas)
            {
                long idEmpresa = Convert.ToInt64(actual.IdEmpresa);
                // On failure the status code from the external call is passed straight back to the
                // client.
                var (ok, httpStatus, err) = await DarDeBajaPedidoBritevexAsync(idDoc, idEmpresa);
                if (!ok)
                {
                    try { await transaction.RollbackAsync(); } catch { }
                    return StatusCode(httpStatus, new { success = false, message = "Error al dar de baja el pedido en BriteVex: " + err });
                }
                bajaBritevex = true;
            }

            // The status read at the start is passed along with the new one. Zero affected rows is
            // treated as a failed move.
            var rows = await VentasSql.UpdatePedidoTbEstAsync(conn, transaction, request.IdPedido, request.Estatus, request.Folio, estatusActual);
            if (rows == 0)
            {
                try { await transaction.RollbackAsync(); } catch { }
                // At this point the accounting document is already cancelled but the order row is
                // not, so the mismatch is logged as critical for manual follow-up.
                if (bajaBritevex)
                    _logger.LogCritical("El pedido {Id} se dio de baja en BriteVex (IDMOV {IdDoc}) pero no se pudo actualizar su estatus", request.IdPedido, idDoc);
                return StatusCode(409, new { success = false, message = "No se pudo mover el pedido." });
            }

            // The audit entry records the old and new status and falls back to "API" when there is
            // no user name.
            await VentasSql.RegistrarBitacoraEstatusAsync(conn, transaction, request.IdPedido, estatusActual, request.Estatus, User?.Identity?.Name ?? "API");

            if (bajaBritevex)
            {
                // A failure here is only logged, and the status change is still committed.
                try
                {
                    await Ventas.Servicios.Ventas.InsertarMovimientoRegistroAsync(conn, transaction, User?.Identity?.Name ?? "EnlaceSuite",
                            $"Cancela pedido con id: {request.IdPedido} y con IDMOV: {idDoc}",
                            HttpContext.ExtraeIpHost());
                }
                catch (Exception bajaEx)
                {
                    _logger.LogWarning(bajaEx, "Error al registrar movimiento en tb_movimientosregistro para pedido {Id}", request.IdPedido);
                }
            }

            await transaction.CommitAsync();
        }
        catch (Exception ex)
        {
            try { await transaction.RollbackAsync(); } catch { }
            _logger.LogError(ex, "Error al actualizar estatus del pedido {Id}", request?.IdPedido);
            return StatusCode(500, new { success = false, message = "Error interno" });
        }

        // Liberar la reserva de cascada si el pedido cancelado no tiene otro pedido relacionado.
        bool liberarCascada = false;
        // This runs after the commit, on the same open connection but without a transaction. If
        // the lookup throws, liberarCascada stays false and nothing is released.
        if (string.Equals(request.Estatus, "Cancelado", StringComparison.OrdinalIgnoreCase))
        {
            try
            {
                long? idRelacionado = await VentasSql.GetIdPedidoRelacionadoAsync(conn, request.IdPedido);
                // Reservations are released only when there is no related order: null or 0
                // releases them, and 42 keeps them.
                liberarCascada = !idRelacionado.HasValue || !(idRelacionado.Value > 0);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[CascadaCot] Error al verificar el pedido cancelado #{Id}", request.IdPedido);
            }
        }

        if (liberarCascada)
        {
            try
            {
                // A missing company context sends a null company code to the release call.
                var cCealCancel = company?.EmpresaActual;
                var nLiberados = await cotPedidoSvc.LiberarPorPedidoCanceladoAsync(request.IdPedido, cCealCancel);
                if (nLiberados > 0)
                    _logger.LogInformation("[CascadaCot] Pedido cancelado #{Id} (Ceal={Ceal}): liberadas {N} reservas de cascada",
                        request.IdPedido, cCealCancel, nLiberados);
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "[CascadaCot] Error al liberar reservas por pedido cancelado #{Id}", request.IdPedido);
            }
        }

        // Notificación por correo al vendedor
        var estatusAccion = request.Estatus ?? "";
        // The salesperson code is used directly as the recipient, and only "Enviado" and
        // "Finalizado" trigger a notice.
        if (!string.IsNullOrEmpty(cVnd) && (estatusAccion == "Enviado" || estatusAccion == "Finalizado"))
        {
            try
            {
                var accounts = await _emailService.GetAccountsAsync();
                // The first active sending account is used. With none, only a warning is logged.
                var cAccount = accounts.FirstOrDefault(a => a.IsActive);
                if (cAccount != null)
                {
                    // Any status other than "Enviado" gets the finalized subject, which here can
                    // only mean "Finalizado".
                    var cSubject = estatusAccion != "Enviado"
                        ? $"Pedido #{request.IdPedido} finalizado"
                        : $"Pedido #{request.IdPedido} enviado";

                    // The salesperson and client names are HTML-encoded because they are stored
                    // data placed into the markup.
                    var cHtml = $"<p>Hola {WebUtility.HtmlEncode(nombreVendedor)},</p>"
                        + $"<p>El pedido #{request.IdPedido}"
                        + (string.IsNullOrEmpty(cliente) ? "" : " (" + WebUtility.HtmlEncode(cliente) + ")")
                        + $" {(estatusAccion == "Enviado" ? "ha sido enviado" : "ha sido finalizado")}."
                        + $" Estatus: <strong>{estatusAccion}</strong></p>";

                    await _emailService.SendEmailAsync(
                        cAccount.AccountId,
                        cVnd,
                        cSubject,
                        "",
                        cHtml,
                        null,
                        null
                    );
                    _logger.LogInformation("Correo de notificación enviado para pedido {Id} a {Dest} ({Estatus})", request.IdPedido, cVnd, estatusAccion);
                }
                else
                {
                    _logger.LogWarning("No hay cuentas activas para notificar el pedido {Id}", request.IdPedido);
                }
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Error al enviar correo del pedido {Id}", request.IdPedido);
            }
        }

        // Success is reported even if the reservation release or the email failed, and
        // bajaBritevex tells the caller whether the accounting document was cancelled.
        return Ok(new { success = true, bajaBritevex, message = bajaBritevex ? "El pedido se dio de baja en BriteVex." : null });
    }
}
