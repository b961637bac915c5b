/*
 * Exposes three admin-only actions over manual SUA filings: fetching a filing's acknowledgment
 * from the external system, cancelling historical records in bulk, and releasing a retrieval that
 * is marked in progress. Retrieval reads the filing row, marks the retrieval through VsLogica,
 * checks and reads the letter file under the RaizDispmag root, and queries the external system. It
 * then records the outcome, the acknowledgment number and its PDF, and writes the audit log. Every
 * action checks PuedeAdministrar first, and a failed audit write never changes the response. An
 * unexpected exception becomes a 500, and during retrieval the code also tries to release the
 * mark.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

/// <summary>
/// Endpoints del portal de Personal para las tramitaciones manuales del Validador SUA:
/// recuperar el acuse de un trámite y liberar su recuperación.
///
/// —– Manejo de errores —– Una falla inesperada del servidor NUNCA se devuelve como 200 OK.
///
/// —– Seguridad —– Solo personal administrador. El archivo de la carta se valida (ruta canónica
/// bajo la raíz de la carta + existencia) antes de leerlo.
/// </summary>
public partial class MovimientosImssController : ControllerBase
{
    /// <summary>
    /// Consulta el acuse del trámite en el sistema que lo recibió y registra el resultado; si ya
    /// resolvió, persiste el número de acuse y guarda el PDF. Requiere puedeAdministrar y la
    /// confirmación del usuario.
    /// </summary>
    public async Task<IActionResult> RecuperarAcuse(int id, [FromQuery] bool confirmado)
    {
        // The permission check runs before the confirmation check, so a non-administrator gets 403
        // even without confirmado.
        if (!PuedeAdministrar())
            return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "Solo el personal administrador puede resolver un acuse." });
        if (!confirmado)
            return BadRequest(new { mensaje = "Confirma el alta en el Módulo SUA: el sistema consulta el trámite por su número de operación." });
        var conexionIbc = _cs.GetConexionIBC();

        try
        {
            await using var c0 = Db(); await c0.OpenAsync();
            // A missing validator table is answered with 503 rather than 404, so the caller can
            // tell an uninitialized module from an unknown filing.
            if (!await TablaExisteAsync(c0)) return StatusCode(StatusCodes.Status503ServiceUnavailable, new { mensaje = "El validador SUA no está inicializado." });

            var (archivoCarta, folio, estadoAcuse, acuseActual) = await LeerInfoAsync(c0, id);
            // A null folio is treated as proof that no row exists for this id.
            if (folio is null) return NotFound(new { mensaje = "No se encontró el trámite." });
            // Any stored state beginning with the coded prefix is refused with 409. The failure
            // branch further down assigns that same coded value to tipo.
            if (estadoAcuse is not null && estadoAcuse.StartsWith(nsj.dltz(14594)))
                return Conflict(new
                {
                    mensaje = estadoAcuse == nsj.dltz(21522)
                        ? nsj.dltz(21525)
                        : nsj.dltz(21523) + (acuseActual.HasValue ? nsj.dltz(21524) + acuseActual + nsj.dltz(8764) : "") + nsj.dltz(8915)
                });
            // A zero result means another request is already resolving this filing, so this one
            // stops before touching the file or the external system.
            if (await VsLogica.RecuperacionEnCursoPendienteAsync(c0, id) == 0)
                return Conflict(new { mensaje = "Esta gestión ya está resolviendo el acuse para este trámite. Intenta de nuevo en unos instantes." });

            var raiz = RaizDispmag();
            // GetFullPath collapses any ".." segments before the prefix test. Appending the
            // separator rejects a sibling folder that shares the prefix: with root C:\suim, the
            // path C:\suim2\a.pdf fails the test.
            var rutaCarta = Path.GetFullPath(archivoCarta ?? "");
            if (!rutaCarta.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(rutaCarta))
            {
                await VsLogica.LiberarRecuperacionAsync(c0, id);
                return NotFound(new { mensaje = "No se encontró el archivo del trámite en la carpeta del SUIM." });
            }

            var pdfBytes = await System.IO.File.ReadAllBytesAsync(rutaCarta);
            // Latin1 maps each byte to exactly one char, so the PDF bytes survive the conversion
            // to text unchanged.
            var pdfText = System.Text.Encoding.Latin1.GetString(pdfBytes); // binario 1:1 (fidelidad)

            // A zero result means the operation changed state after it was read, so the external
            // query is skipped.
            if (await VsLogica.ResetearOperacionRecuperandoPendienteAsync(c0, id, Usuario) == 0)
            {
                await VsLogica.LiberarRecuperacionAsync(c0, id);
                return Conflict(new { mensaje = "La operación cambió o ya terminó. Recarga el detalle e intenta de nuevo." });
            }

            var (resuelto, pendiente, error, acuse, respuesta, acusePdf) = await VsLogica.ConsultarEstadoTramiteAsync(
                conexionIbc, _log, folio, pdfText, HttpContext.RequestAborted, false);

            // A resolved query with a non-empty acknowledgment gets one state. A resolved query
            // without an acknowledgment, or a pending one, shares a second state. Anything else
            // gets the failure state.
            var tipo = resuelto ? (acuse.Length > 0 ? nsj.dltz(21528) : nsj.dltz(21522))
                     : pendiente ? nsj.dltz(21522)
                     : nsj.dltz(14594);
            var texto = resuelto ? respuesta : error ?? "";
            // The stored message is cut to a fixed maximum length. Shorter text is kept whole.
            var mensaje = texto.Length <= (int)nsh.dltr(5385) ? texto : texto.Substring(0, (int)nsh.dltr(5385));
            // An empty or non-numeric acknowledgment parses to null, so neither the number nor the
            // PDF is saved.
            long? acuseNum = long.TryParse(acuse, out var numero) ? numero : null;

            await VsLogica.RegistrarResultadoAsync(c0, id, tipo, acuseNum, mensaje);
            if (acuseNum.HasValue)
                await VsLogica.ActualizarAcuseAsync(c0, id, acuseNum.Value);

            if (acuseNum.HasValue && acusePdf.Length > 0)
            {
                // A failure to save the PDF is only logged, so the result and number already
                // recorded stay in place.
                try { await GuardarAcuseAsync(c0, id, acuseNum.Value, acusePdf); }
                catch (Exception ex) { _log.LogWarning(ex, nsj.dltz(21529)); }
            }

            try
            {
                // Audit failures are swallowed so that they cannot turn a completed retrieval into
                // an error response.
                await Bitacora.RegistrarAsync(c0, Usuario, nsj.dltz(21530),
                    folio + nsj.dltz(4054) + tipo + (acuseNum.HasValue ? nsj.dltz(21531) + acuseNum : ""), Ip, null);
            }
            catch
            {
            }

            _log.LogInformation(nsj.dltz(21532), folio, Usuario, tipo, acuse);
            // The response status and body depend only on tipo: success carries the acknowledgment
            // number as lote, and the other two states return ok = false with their own codes.
            if (tipo == nsj.dltz(21528))
                return Ok(new
                {
                    ok = true,
                    estado = tipo,
                    lote = acuseNum,
                    mensaje = $"{nsj.dltz(21533)}{acuseNum}{nsj.dltz(21534)}",
                    respuesta
                });
            if (tipo == nsj.dltz(21522))
                return StatusCode((int)nsh.dltr(5705), new
                {
                    ok = false,
                    estado = tipo,
                    mensaje = resuelto ? nsj.dltz(21535) : error,
                    respuesta = resuelto ? respuesta : null
                });
            // Only the failure state reaches this point. A null error falls back to a coded
            // default message.
            return StatusCode((int)nsh.dltr(5523), new
            {
                ok = false,
                estado = tipo,
                mensaje = (error ?? nsj.dltz(21536)) + nsj.dltz(21537)
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(21538), id);
            // A fresh connection releases the retrieval mark so the filing is not left blocked
            // after an exception. Errors during the release are ignored so the 500 is still
            // returned.
            try
            {
                await using var cb = Db();
                await VsLogica.LiberarRecuperacionAsync(cb, id);
            }
            catch
            {
            }
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { mensaje = nsj.dltz(21539) });
        }
    }

    /// <summary>
    /// Ejecuta la cancelación de los históricos en revisión y la registra en la bitácora.
    /// Solo para el personal administrador.
    /// </summary>
    public async Task<IActionResult> CancelarHistoricos()
    {
        if (!PuedeAdministrar())
            return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "Solo el personal administrador puede cancelar históricos." });
        try
        {
            await using var conn = Db(); await conn.OpenAsync();
            // The bulk cancellation runs before the audit entry, so the entry is written only
            // after it succeeds.
            await AsistentesImss.CancelarHistoricosAsync(conn);

            try
            {
                await Bitacora.RegistrarAsync(conn, Usuario, nsj.dltz(21541), nsj.dltz(21542), Ip, null);
            }
            catch
            {
            }

            _log.LogInformation(nsj.dltz(21543), Usuario, _cs.Empresa);
            return Ok(new { ok = true, mensaje = nsj.dltz(21544) });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(21545));
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = nsj.dltz(12893) });
        }
    }

    /// <summary>
    /// Libera la recuperación del acuse de un trámite y la registra en la bitácora.
    /// Solo para el personal administrador.
    /// </summary>
    public async Task<IActionResult> DesbloquearRecuperacion(int id)
    {
        if (!PuedeAdministrar())
            return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "Solo el personal administrador puede resolver un acuse." });
        try
        {
            await using var conn = Db();
            // A zero result means there was nothing to release for this id, answered with 409.
            if (await VsLogica.DesbloquearRecuperacionAsync(conn, id) == 0)
                return Conflict(new { mensaje = nsj.dltz(21546) });

            try
            {
                await Bitacora.RegistrarAsync(conn, Usuario, nsj.dltz(21547), $"{nsj.dltz(21436)}{id}", Ip, null);
            }
            catch
            {
            }

            return Ok(new { success = true });
        }
        catch (Exception ex)
        {
            // Unexpected errors are logged and returned as 500 with the same coded message that
            // CancelarHistoricos uses.
            _log.LogError(ex, nsj.dltz(21548));
            return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = nsj.dltz(12893) });
        }
    }
}
