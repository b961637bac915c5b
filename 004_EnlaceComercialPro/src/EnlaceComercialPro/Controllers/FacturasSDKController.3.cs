using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Extensions.Logging;
using System.Text.Json;
using System.Text;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;

namespace EnlaceComercialPro.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    // =========================================================================
    // 10. Clonar factura existente (POST /clonar/{documentId})
    //     Reemplaza el flow VBA legacy "crear XML → modificar → re-importar"
    //     por una operación atómica del bridge:
    //       SDK::editar(id) → ClonarDocumentoEnVistaModificacion() → guardar() →
    //       SDK::cerrarEmpresa
    //     El bridge expone este comportamiento como
    //     POST /api/sdk/documentos/clonar/{id}?nuevoClienteId=N (SdkRoutes.ts ~L2041).
    //
    //     IMPORTANTE — firmado/timbrado se PIERDE al clonar (no se preserva el
    //     UUID SAT del origen). El frontend muestra un confirm modal antes de
    //     llamar a este endpoint para warning explícito.
    //
    //     Notas de plataforma:
    //     - 100% Windows-only (P/Invoke nativo a MGW_SDK.dll via bridge).
    //     - cwd del bridge debe contener DLLs nativas SDK32 (validado al boot).
    //     - La modificación CFDI 4.0 (metodoPago/formaPago/serie) NO es atómica
    //       dentro del clon — Lorlerel copia el objeto CDocumento completo y no
    //       expone las propiedades CFDI 4.0 separadas. El frontend hace follow-up
    //       POST /actualizar con documentID retornado después de clonar.
    // =========================================================================
    [HttpPost("clonar/{documentId}")]
    public async Task<IActionResult> ClonarFactura(long documentId, [FromQuery] long? nuevoClienteId = null)
    {
        // Validación temprana antes de cualquier IO/HTTP.
        if (documentId <= 0)
            return BadRequest(new { error = "documentId inválido (>0)." });

        // An explicit 0 or negative value is rejected rather than treated as absent. Only a
        // missing parameter means the source document's client is kept.
        if (nuevoClienteId.HasValue && nuevoClienteId.Value <= 0)
            return BadRequest(new { error = "nuevoClienteId debe ser >0 cuando se proporciona." });

        try
        {
            // El bridge está expuesto bajo prefijo /api/sdk → /mgw → /documentos
            // (vista verificada en Server/ServidorREST/SdkRoutes.ts L69: app.use('/documentos', ...)).
            // Construimos query string opcional con nuevoClienteId.
            var path = $"/mgw/documentos/clonar/{documentId}";
            // The value is a long, so it needs no URL escaping.
            if (nuevoClienteId.HasValue)
                path += $"?nuevoClienteId={nuevoClienteId.Value}";

            // El _bridgeFactory.Create() ya aplica el headers x-api-key y x-bridge-key
            // (configurados desde appsettings.json del DevOps UI). NO duplicar acá.
            using var client = _bridgeFactory.Create();
            // Timeout extendido: el bridge hace warmup + clonar + guardar, típicamente
            // ~3-8s pero puede demorar si el SDK está ocupado (rebuild de índices).
            client.Timeout = TimeSpan.FromMinutes(3);

            // PostAsync con cadena vacía como body — el endpoint del bridge solo
            // lee params de URL/query, no necesita body JSON.
            var response = await client.PostAsync(path,
                new StringContent("", Encoding.UTF8, "application/json"));

            // The body is read before the status check so that every error response can include
            // the bridge text.
            var raw = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
            {
                // Mapeo amigable de errores conocidos del bridge a HTTP status correcto.
                if ((int)response.StatusCode == 404)
                    return NotFound(new { error = $"Documento #{documentId} no existe en la empresa configurada.", bridge = raw });
                // 409 and 422 keep the bridge status but share one message. The exact cause is
                // only in the bridge field.
                if ((int)response.StatusCode == 409 || (int)response.StatusCode == 422)
                {
                    // 409 = EFACTURA bloqueado o estado no éditable.
                    // 422 = entidad referenciada no existe (cliente, producto, etc.).
                    return StatusCode((int)response.StatusCode, new { error = "El SDK rechazó el clon (factura bloqueada/cancelada o cliente inválido).", bridge = raw });
                }
                return StatusCode((int)response.StatusCode, new { error = "Error en el Bridge al clonar factura.", bridge = raw });
            }

            // Parsear response del bridge — formato esperado:
            // { ok: true, documentIdNuevo: 456, mensaje: "Factura clonada correctamente", source: 123, destination: 0 }
            long newDocId = 0L;
            string msg = "Factura clonada correctamente";
            try
            {
                using var jsonDoc = JsonDocument.Parse(raw);
                var root = jsonDoc.RootElement;

                // The ValueKind check keeps TryGetInt64 from throwing on non-numeric values.
                // documentIdNuevo wins over documentId. Names match case-sensitively here, unlike
                // in CrearFactura.
                if (root.TryGetProperty("documentIdNuevo", out var nd) && nd.ValueKind == JsonValueKind.Number && nd.TryGetInt64(out var ndv))
                    newDocId = ndv;
                else if (root.TryGetProperty("documentId", out var d2) && d2.ValueKind == JsonValueKind.Number && d2.TryGetInt64(out var d2v))
                    // Fallback: bridge devuelve documentId en alguna variante documentada.
                    newDocId = d2v;

                if (root.TryGetProperty("mensaje", out var mv) && mv.ValueKind == JsonValueKind.String)
                    msg = mv.GetString() ?? msg;
            }
            catch (Exception exParse)
            {
                // If parsing fails, the call is still reported as success, with documentId 0 and
                // the default message.
                _logger.LogWarning(exParse, "No se pudo parsear response del bridge al clonar — devolviendo body crudo");
            }

            _logger.LogInformation("[ClonarFactura] Bridge clonó doc origen {SourceId} → doc nuevo {NewId} (cliente={ClienteHint})",
                documentId, newDocId, nuevoClienteId?.ToString() ?? "N/A");

            return Ok(new
            {
                ok = true,
                documentId = newDocId,
                sourceDocId = documentId,
                mensaje = msg,
                bridge = raw,
                advertencia = "El CFDI clonado NO heriencia el UUID/sello SAT — requiere re-firmado/timbrado al finalizar."
            });
        }
        catch (TaskCanceledException ex) when (!HttpContext.RequestAborted.IsCancellationRequested)
        {
            // This is reached only when the HttpClient timeout fired while the caller was still
            // connected. The text names 3 min, so keep it matched to client.Timeout.
            _logger.LogWarning(ex, "Timeout (>3min) al clonar factura {Id}", documentId);
            return StatusCode(504, new
            {
                error = "Timeout: el bridge tardó más de 3 min en clonar la factura. Puede haber otra operación BriteVex concurrente. Verifica en SAT XML Recibidos antes de reintentar.",
                sourceDocId = documentId
            });
        }
        catch (HttpRequestException ex)
        {
            // Connection-level failures land here as 502. Timeouts never do, because
            // TaskCanceledException is not an HttpRequestException and is handled above.
            _logger.LogError(ex, "Bridge no alcanzable al clonar factura {Id}", documentId);
            return StatusCode(502, new
            {
                error = "No se pudo contactar al bridge SDK. Verifica que la API C# (ServidorSQL.exe :4175) esté corriendo.",
                sourceDocId = documentId
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al clonar factura {Id}", documentId);
            return StatusCode(500, new { error = ex.Message, sourceDocId = documentId });
        }
    }
}
