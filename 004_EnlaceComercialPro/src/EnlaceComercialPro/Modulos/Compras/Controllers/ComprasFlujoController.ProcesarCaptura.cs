/*
 * Receives a supplier's CFDI purchase as JSON, checks it, forwards it to the bridge and then
 * records follow-up state. Procesar reads the action and the document type, parses the base64 XML,
 * and requires a supplier id plus exactly one assignment per CFDI line. It then takes a
 * session-owned SQL Server application lock named after the normalized UUID, so the same invoice
 * cannot be processed twice at once. While holding the lock it rejects UUIDs already linked to a
 * purchase, runs the purchase gates, builds one item per line and posts the payload to a bridge
 * endpoint chosen by the action. The bridge's answer decides the status code, failures in
 * follow-up bookkeeping are only logged, and the finally block releases the lock on the same
 * connection before disposing it.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    // -----------------------------------------------------------------
    // POST /api/compras-flujo/procesar
    // Body JSON: { accept, tipo_documento, factura_pdf_b64, id_proveedor, partidas[] }
    // partidas: una asignacion por concepto del CFDI (id_producto o producto_nuevo).
    // -----------------------------------------------------------------
    [NonAction]
    public async Task<IActionResult> ProcesarCaptura([FromBody] JsonElement body)
    {
        // Declared outside both try blocks so the finally block can release the lock through this
        // same connection, because a lock with LockOwner 'Session' belongs to this connection's
        // session.
        SqlConnection? conn = null;
        // Set only after the lock has been granted, so an early return or a refused lock never
        // leads to a sp_releaseapplock call.
        string? lockRecurso = null;
        try
        {
            // The inner try turns any unexpected exception into a generic 500, while the outer
            // finally still runs for every return, including validation errors returned after the
            // connection is opened.
            try
            {
                // ---- Leer parametros ----
                string accionRaw = body.TryGetProperty("accept", out var acceptEl) && acceptEl.ValueKind == JsonValueKind.String
                    ? (acceptEl.GetString() ?? "Accept") : "Accept";

                // Exactly "Accept" validates, "Stage1" approves, and any other string, including
                // an empty one, captures. A missing or non-string "accept" counts as "Accept".
                string url;
                if (accionRaw == "Accept")
                    url = "Compras/ValidarFacturaProveedor.php";
                else if (accionRaw == "Stage1")
                    url = "Compras/AprobarFacturaProveedor.php?aprobar=1";
                else
                    url = "Compras/CapturarFacturaProveedor.php";

                string tipoDoc = body.TryGetProperty("tipo_documento", out var tipoEl) && tipoEl.ValueKind == JsonValueKind.String
                    ? (tipoEl.GetString() ?? "factura") : "factura";
                // Only "nota_credito" is kept; any other value, such as "FACTURA" or "ticket",
                // becomes "factura", which later selects supplier status 1 instead of 2.
                if (tipoDoc != "nota_credito")
                    tipoDoc = "factura";

                string cfdiXmlB64 = body.TryGetProperty("factura_pdf_b64", out var xmlEl) && xmlEl.ValueKind == JsonValueKind.String
                    ? (xmlEl.GetString() ?? "") : "";
                if (string.IsNullOrWhiteSpace(cfdiXmlB64))
                    return BadRequest(new { ok = false, error = "El CFDI XML es obligatorio." });

                CfDiCompraParsed parsed;
                try
                {
                    // Any exception from ParseCfdi becomes a 400 with a fixed message and is
                    // logged as a warning instead of reaching the generic 500 handler.
                    parsed = ParseCfdi(cfdiXmlB64);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "CompraFlujo: no se pudo leer el CFDI XML.");
                    return BadRequest(new { ok = false, error = "El archivo no es un CFDI válido (XML ilegible)." });
                }
                if (parsed.Partidas.Count == 0)
                    return BadRequest(new { ok = false, error = "El CFDI no contiene partidas (Conceptos vacio)." });

                // An id sent as a JSON string, such as "12", yields 0 and is rejected below. A
                // fractional number such as 12.5 makes GetInt64 throw, which ends in the generic
                // 500.
                long proveedorId = body.TryGetProperty("id_proveedor", out var proveedorEl)
                    && proveedorEl.ValueKind == JsonValueKind.Number ? proveedorEl.GetInt64() : 0L;
                if (proveedorId <= 0)
                    return BadRequest(new { ok = false, error = "Seleccione el proveedor de la factura." });

                // Assignments are matched to CFDI lines by position, so the lengths must be equal;
                // a CFDI with 3 lines and 2 assignments is rejected.
                if (!body.TryGetProperty("partidas", out var asignaciones)
                    || asignaciones.ValueKind != JsonValueKind.Array
                    || asignaciones.GetArrayLength() != parsed.Partidas.Count)
                    return BadRequest(new { ok = false, error = "Cada concepto del CFDI debe tener su asignacion de producto." });

                // Trimming and upper-casing gives the lock name, the duplicate lookup, the bridge
                // query and the later updates one spelling of the UUID, whatever its case in the
                // XML.
                string uuid = (parsed.Uuid ?? "").Trim().ToUpperInvariant();
                if (uuid.Length == 0)
                    return BadRequest(new { ok = false, error = "El CFDI no tiene UUID (TimbreFiscalDigital)." });

                conn = new SqlConnection(_connectionString);
                await conn.OpenAsync();

                // Evita que dos usuarios procesen la misma factura a la vez.
                string recurso = "compras-flujo:" + uuid;
                // With LockTimeout 0 there is no waiting. sp_getapplock returns 0 when the lock is
                // granted and a negative code when it cannot be granted at once, which becomes a
                // 409.
                int lockResultado = await conn.ExecuteScalarAsync<int>(
                    "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @Recurso, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;",
                    new { Recurso = recurso });
                if (lockResultado < 0)
                    return Conflict(new { ok = false, error = "Otro usuario esta procesando esta misma factura. Intente mas tarde." });
                lockRecurso = recurso;

                // The duplicate check runs only after the lock is held, so two concurrent requests
                // for one UUID cannot both find no purchase and both continue.
                long? compraExistente = await ComprasCfdiRepository.BuscarCompraPorUuidAsync(conn, uuid);
                long idExistente = compraExistente.GetValueOrDefault();
                if (idExistente > 0)
                    return Conflict(new { ok = false, error = $"Esta factura ya fue registrada (compra {idExistente})." });

                // This second connection is separate from the one holding the lock; it serves the
                // gate check and the CFDI registration and is disposed when this block ends.
                using (var connGate = new SqlConnection(_connectionString))
                {
                    string? errorNomenclatura = await ValidarGatesCompra(
                        connGate, parsed, proveedorId, "ACT.CFDI", validarNomenclatura: true, dmOn: true);
                    if (errorNomenclatura != null)
                        return BadRequest(new { ok = false, error = errorNomenclatura });

                    // Approval skips RegistrarCfdiSiNoExiste; validation and capture call it
                    // before the bridge request.
                    if (accionRaw != "Stage1")
                        await RegistrarCfdiSiNoExiste(connGate, parsed);
                }

                var items = new List<Dictionary<string, object>>();
                for (int v = 0; v < parsed.Partidas.Count; v++)
                {
                    var partida = parsed.Partidas[v];
                    JsonElement asignacion = asignaciones[v];
                    // The rate is a percentage derived from amounts over the discounted base:
                    // Importe 1000, Descuento 0 and ImporteIva 160 give 160/1000*100 = 16.0. A line
                    // whose Importe minus Descuento is 0 or less gets 0, which avoids a division
                    // by zero.
                    double tasaIva = partida.Importe - partida.Descuento > 0m
                        ? (double)(partida.ImporteIva / (partida.Importe - partida.Descuento) * 100m)
                        : 0d;
                    var item = new Dictionary<string, object>
                    {
                        ["clave"] = partida.Clave,
                        ["descripcion"] = partida.Descripcion,
                        ["cantidad"] = (double)partida.Cantidad,
                        ["precio"] = (double)partida.ValorUnitario,
                        ["tasa_iva"] = tasaIva,
                        ["descuento"] = (double)partida.Descuento,
                        ["unidad"] = partida.Unidad
                    };

                    // True unless the assignment is an object with actualizar_precio literally
                    // false. {"id_producto":7} gives true,
                    // {"id_producto":7,"actualizar_precio":false} gives false, and a null
                    // assignment gives true.
                    bool actualizarPrecio = asignacion.ValueKind != JsonValueKind.Object
                        || !asignacion.TryGetProperty("actualizar_precio", out var actualizarEl)
                        || actualizarEl.ValueKind != JsonValueKind.False;

                    // id_producto takes precedence when both keys are present, and only a positive
                    // JSON number counts.
                    if (asignacion.ValueKind == JsonValueKind.Object
                        && asignacion.TryGetProperty("id_producto", out var productoEl)
                        && productoEl.ValueKind == JsonValueKind.Number
                        && productoEl.GetInt64() > 0)
                    {
                        item["id_producto"] = productoEl.GetInt64();
                        item["actualizar"] = actualizarPrecio;
                    }
                    else if (asignacion.ValueKind == JsonValueKind.Object
                        && asignacion.TryGetProperty("producto_nuevo", out var nuevoEl)
                        && nuevoEl.ValueKind == JsonValueKind.Object)
                    {
                        // The new product is built entirely from the CFDI line; the request's
                        // producto_nuevo object is only checked to be an object, and its contents
                        // are never read.
                        item["producto_nuevo"] = new
                        {
                            clave = partida.Clave,
                            nombre = partida.Descripcion,
                            claveProdServ = partida.ClaveProdServ,
                            claveUnidad = partida.ClaveUnidad
                        };
                        item["actualizar"] = true;
                    }
                    else
                    {
                        // The number shown is 1-based, and one unassigned line rejects the whole
                        // request before any bridge call.
                        return BadRequest(new { ok = false, error = $"La partida {v + 1} no tiene producto asignado ni alta de producto nuevo." });
                    }
                    items.Add(item);
                }

                // The currency is always sent as MXN, regardless of the CFDI.
                string json = JsonSerializer.Serialize(new
                {
                    proveedorId,
                    rfc = parsed.RfcProveedor,
                    nombre = parsed.NombreProveedor,
                    serie = parsed.SerieFiscal,
                    folio = parsed.Folio,
                    uuid,
                    moneda = "MXN",
                    tipoDoc,
                    items
                });

                using var http = _bridgeFactory.Create(TimeSpan.FromMinutes(20));
                // Stage1's path already has a query string, so for UUID "ABC" the request goes to
                // "Compras/AprobarFacturaProveedor.php?aprobar=1&uuid=ABC"; the other paths get
                // "?uuid=ABC".
                url = url + ((accionRaw == "Stage1" ? "&uuid=" : "?uuid=") + Uri.EscapeDataString(uuid));
                using var respuesta = await http.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json"));
                string result = await respuesta.Content.ReadAsStringAsync();

                bool exito = false;
                long idCompra = 0;
                try
                {
                    using var doc = JsonDocument.Parse(result);
                    // GetBoolean throws when "ok" is not a JSON boolean. That case and a body that
                    // is not JSON are caught below, which leaves exito false and idCompra 0.
                    exito = doc.RootElement.TryGetProperty("ok", out var okEl) && okEl.GetBoolean();
                    if (doc.RootElement.TryGetProperty("id_compra", out var idEl) && idEl.ValueKind == JsonValueKind.Number)
                        idCompra = idEl.GetInt64();
                }
                catch { /* respuesta no JSON valida — se trata como fallo abajo. */ }

                // The HTTP status is checked before the parsed flag, so a non-success status
                // always gives a 500, whatever the body says.
                if (!respuesta.IsSuccessStatusCode)
                {
                    _logger.LogWarning("CompraFlujo: el bridge respondio {Status}: {Respuesta}", (int)respuesta.StatusCode, result);
                    return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "El servicio de Enlace XI no respondio correctamente." });
                }

                if (!exito)
                {
                    _logger.LogWarning("CompraFlujo rechazado: {Respuesta}", result);
                    // A 2xx reply whose ok is not true becomes a 422, with the message taken from
                    // the bridge's body by ExtraerMensaje.
                    return StatusCode(StatusCodes.Status422UnprocessableEntity, new { ok = false, error = ExtraerMensaje(result) });
                }

                try
                {
                    // A failure here is only logged; the bridge has already succeeded, so the
                    // request still returns the bridge's body.
                    await SetReferenciaCfdi(result, parsed.SerieFiscal, parsed.Folio, uuid);
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "CompraFlujo: no se pudo setear Referencia=Serie+Folio.");
                }

                // Approval ends here after marking the CFDI as approved; it never records a
                // capture, updates the supplier or runs post-processing.
                if (accionRaw == "Stage1")
                {
                    try
                    {
                        using var connAprobar = new SqlConnection(_connectionString);
                        await ComprasCfdiRepository.MarcarCfdiAprobadoAsync(connAprobar, uuid);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "CompraFlujo: no se pudo marcar el CFDI {Uuid} como aprobado.", uuid);
                    }
                    return Content(result, "application/json");
                }

                // The follow-up steps need a positive id_compra. A successful reply without one is
                // passed to the client unchanged.
                if (idCompra > 0)
                {
                    // This call has no try of its own, so an exception from it goes to the outer
                    // catch and the client gets a 500 even though the bridge accepted the
                    // purchase.
                    await RegistrarCapturaFactura(idCompra, accionRaw == "Accept" ? "VALIDADA" : "CAPTURADA");

                    try
                    {
                        using var connProveedor = new SqlConnection(_connectionString);
                        await ComprasCfdiRepository.ActualizarEstatusProveedorAsync(
                            connProveedor, tipoDoc == "nota_credito" ? 2 : 1, proveedorId);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "CompraFlujo: no se pudo actualizar el proveedor {ProveedorId}.", proveedorId);
                    }

                    try
                    {
                        using var connPost = new SqlConnection(_connectionString);
                        // Post-processing receives the original base64 text from the request, not
                        // the parsed model.
                        await PostProcesarFacturaCfdi(connPost, idCompra, uuid, proveedorId, cfdiXmlB64);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogWarning(ex, "CompraFlujo: fallo el post-proceso de la compra {IdCompra} (UUID {Uuid}).", idCompra, uuid);
                    }
                }

                return Content(result, "application/json");
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error en CompraFlujo.");
                return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, error = "Ocurrió un error al procesar la captura de la factura." });
            }
        }
        finally
        {
            if (conn != null)
            {
                try
                {
                    // Errors during release are swallowed so that DisposeAsync below always runs.
                    if (lockRecurso != null)
                        await conn.ExecuteScalarAsync<int>(
                            "DECLARE @r int; EXEC @r = sp_releaseapplock @Resource = @Recurso, @LockOwner = 'Session'; SELECT @r;",
                            new { Recurso = lockRecurso });
                }
                catch { }
                await conn.DisposeAsync();
            }
        }
    }
}
