/*
 * Handles an invoice edit posted as raw JSON by validating the invoice id, refusing the edit while
 * stamping may be in progress, and then turning loosely typed request fields into one edit request
 * for the editing service. Parsing is lenient: optional fields that fail to parse become null
 * rather than rejecting the request. The service decides the final HTTP status and body, which the
 * action passes through unchanged.
 */
using Dapper;
using System.Globalization;
using System.Security.Claims;
using System.Text.Json;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using SynoBex.Modulos.Facturacion.Servicios;
using MailKit;
using MailKit.Net.Smtp;
using MailKit.Security;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MimeKit;
using UglyToad.PdfPig;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    [HttpPost("editar")]
    public async Task<IActionResult> EditarFactura(
        [FromBody] System.Text.Json.JsonElement request)
    {
        // A missing id is rejected before any parsing.
        if (!request.TryGetProperty("facturaId", out var facturaIdElement))
            return BadRequest(new { exito = false, mensaje = "facturaId es requerido." });

        long facturaId;
        // GetInt64 throws for strings such as "123" or for out-of-range numbers, and the bare
        // catch turns any of these into a 400.
        try { facturaId = facturaIdElement.GetInt64(); }
        catch { return BadRequest(new { exito = false, mensaje = "facturaId invalido." }); }

        // Zero and negative ids are refused without calling the service.
        if (facturaId <= 0)
            return BadRequest(new { exito = false, mensaje = "Factura no encontrada." });

        // CROSS-MODULE: bloquea edicion durante timbrado en curso
        if (TimbradoPosiblementeEnCurso(facturaId))
            return Conflict(new { exito = false, mensaje = "CROSS-MODULE: No se puede editar durante timbrado en curso." });

        long? coercedClienteId = LeerLongNullable(request, "clienteId");
        // This fallback accepts an id sent as a string, but only a positive one. "0" or "abc"
        // leaves the value null.
        if (!coercedClienteId.HasValue && long.TryParse(LeerString(request, "clienteId"), out var clienteIdParsed) && clienteIdParsed > 0)
            coercedClienteId = clienteIdParsed;
        // A missing, non-array or empty "partidasModificar" sends null rather than an empty list.
        // The short-circuit means pmEl is only read once it is known to be a non-empty array.
        bool hasPartidasModificar = request.TryGetProperty("partidasModificar", out var pmEl)
            && pmEl.ValueKind == System.Text.Json.JsonValueKind.Array && pmEl.GetArrayLength() > 0;
        // The date is parsed with the current culture. The exchange rate is parsed with the
        // invariant culture, so "1.5" gives 1.5 and "1,5" gives null. The motive falls back to
        // notasInternas, which can then fill two fields.
        var edicion = new SolicitudEdicionFactura(
            facturaId,
            DateTime.TryParse(LeerString(request, "fechaFactura"), out var fechaFacturaParsed) ? fechaFacturaParsed : null,
            LeerString(request, "serie"),
            LeerLongNullable(request, "metodoPagoId"),
            LeerLongNullable(request, "formaPagoId"),
            LeerLongNullable(request, "condicionesPagoId"),
            coercedClienteId,
            LeerString(request, "lineaCredito"),
            decimal.TryParse(LeerString(request, "tipoCambio"), NumberStyles.Float, CultureInfo.InvariantCulture, out var tipoCambioParsed) ? tipoCambioParsed : null,
            LeerString(request, "emailReceptor"),
            LeerString(request, "ccReceptor"),
            LeerString(request, "notasInternas"),
            LeerString(request, "comprobantesRelacionados"),
            LeerString(request, "tipoRelacion"),
            LeerString(request, "motivoInterno") ?? LeerString(request, "notasInternas") ?? LeerString(request, "motivoEdicion"),
            hasPartidasModificar
                ? pmEl.EnumerateArray().Select(LeerPartidaEdicion).ToList()
                : null);

        var result = await FacturasEdicionServicio.ActualizarAsync(_connectionString, edicion, _logger);
        return StatusCode(result.Status, result.Cuerpo);
    }
}
