/*
 * Serves a PDF-link request for one invoice by running database checks and then a bridge call, all
 * over one SqlConnection that this method opens and owns. ObtenerDatosFacturaAsync,
 * AdquirirLockAsync and LiberarLockAsync share that connection, so the lock is taken and released
 * on the same connection. The checks run in a fixed order: id, existence, Estado, cancellation,
 * stamping, lock, then bridge. claveLock tells the finally block whether a release is owed.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro;
using EnlaceComercialPro.Filters;
namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;
public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Every error body has success and mensaje; a successful bridge call returns the bridge's own
    /// JSON instead.
    /// </summary>
    public async Task<IActionResult> RedirecionarPdfBloqueado(long id)
    {
        // Ids of zero or below are rejected before any connection is opened.
        if (id <= 0)
            return BadRequest(new
            {
                success = false,
                mensaje = (string?)"Id inválido"
            });

        // Both are declared outside the try so the finally block can reach them; claveLock stays
        // null until the lock is held.
        SqlConnection? connection = null;
        string? claveLock = null;
        try
        {
            connection = new SqlConnection(_connectionString);
            await connection.OpenAsync();
            dynamic? datos = await ObtenerDatosFacturaAsync(connection, id);

            if (datos == null)
                return NotFound(new
                {
                    success = false,
                    mensaje = (string?)"Factura no encontrada"
                });

            // Only Estado 1 passes. The null test runs first, so Convert never sees a missing
            // value.
            if (datos.Estado == null || Convert.ToInt32(datos.Estado) != 1)
                return BadRequest(new
                {
                    success = false,
                    mensaje = (string?)"Esta factura no tiene PDF"
                });

            // Any cancellation date blocks the request, whatever Estado is.
            if (datos.FechaCancelacion != null)
                return BadRequest(new
                {
                    success = false,
                    mensaje = (string?)"Ruta de PDF inválida"
                });

            // A stamping status of 3 or a non-empty Uuid counts as stamped, and the answer is a
            // 200 with yaTimbrada true. No lock is taken and no bridge call is made.
            if (Convert.ToInt32(datos.EstadoTimbrado) == 3 || !string.IsNullOrEmpty((string)datos.Uuid))
                return Ok(new
                {
                    success = true,
                    yaTimbrada = true,
                    mensaje = (string?)"La factura ya está timbrada"
                });

            // Paso 1: adquirir lock ANTES de llamar al ERP
            if (await AdquirirLockAsync(connection, id) < 0)
                return Conflict(new
                {
                    success = false,
                    mensaje = (string?)"Hay una operación en curso"
                });

            // Paso 2: llamar al ERP
            claveLock = ClaveLock(id);
            // If the 15-second limit surfaces as a TaskCanceledException, it is answered with 504
            // below.
            using var bridge = _bridgeFactory.Create(TimeSpan.FromSeconds(15));
            var url = $"/api/erp/pdf-url/{id}";
            var respuesta = await bridge.GetAsync(url);

            // The body is read before the status check so failed responses can be logged with it.
            var json = await respuesta.Content.ReadAsStringAsync();

            if (respuesta.IsSuccessStatusCode)
            {
                try
                {
                    // Parsing into a JsonElement relays the bridge body as JSON. A non-JSON body,
                    // such as plain text, throws JsonException and becomes a 502.
                    return Ok(JsonSerializer.Deserialize<JsonElement>(json));
                }
                catch (JsonException)
                {
                    _logger.LogWarning("PDF SDK: respuesta no-JSON del Bridge para id={Id}: {Body}", id, json);
                    return StatusCode(502, new { success = false, mensaje = (string?)"Respuesta inválida del puente" });
                }
            }

            _logger.LogWarning("PDF SDK: Bridge respondió {Status} para id={Id}: {Body}", (int)respuesta.StatusCode, id, json);
            // The bridge's status code passes through, so a 404 from the bridge becomes a 404
            // here, with a generic message.
            return StatusCode((int)respuesta.StatusCode, new { success = false, mensaje = (string?)"Error en la comunicación con el ERP" });
        }
        catch (TaskCanceledException)
        {
            return StatusCode(504, new { success = false, mensaje = (string?)"Tiempo de espera agotado" });
        }
        catch (HttpRequestException ex)
        {
            _logger.LogWarning(ex, "PDF SDK: error de red para id={Id}", id);
            return StatusCode(502, new { success = false, mensaje = (string?)"Error de red al contactar ERP" });
        }
        catch (Exception ex)
        {
            // Any other failure, including database errors from OpenAsync or the queries, becomes
            // a 500.
            _logger.LogError(ex, "PDF SDK: error inesperado para id={Id}", id);
            return StatusCode(500, new { success = false, mensaje = (string?)"Error interno" });
        }
        finally
        {
            // El unlock se ejecuta siempre que el lock haya sido adquirido, sea cual sea el resultado.
            if (connection != null)
            {
                try
                {
                    // Requests that returned before the lock, including the 409 case, skip the
                    // release. Release errors are swallowed so they don't replace the response
                    // already chosen.
                    if (claveLock != null)
                        await LiberarLockAsync(connection, id);
                }
                catch
                {
                    // Liberación del lock de mejor esfuerzo
                }
                // Disposal comes after the unlock because LiberarLockAsync uses this connection.
                await connection.DisposeAsync();
            }
        }
    }
}
