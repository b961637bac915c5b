/*
 * Checks typed invoice folios for payment-receipt vouchers and links a saved voucher's invoices to
 * it. The HTTP endpoint runs its checks in order: it first asks whether the folio is already tied
 * to another voucher, then whether it exists, then whether it belongs to the customer. Each
 * outcome returns a JSON body with existe plus either a message or the amount, stamp flag and
 * plant. The two internal methods reuse the caller's connection and optional transaction so they
 * can run inside a voucher save. Folios are always matched both as typed and with hyphens removed.
 */
using System.Globalization;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

public partial class ContraReciboController : Controller
{
    [HttpGet]
    [Route("api/ContraRecibo/ValidarFolioFactura")]
    public async Task<IActionResult> ValidarFolioFactura(string folio, int? crId = null, int clienteId = 0)
    {
        // clienteId is replaced by ScopeClienteId's result before any query, so every later filter
        // uses that value.
        clienteId = ScopeClienteId(clienteId);
        try
        {
            int? clienteCR;
            using (var db = AppDb.Open(_connectionString))
            {
                // The hyphen-free form lets "A-123" and "A123" match the same invoice, and a null
                // folio becomes an empty string.
                var normBase = (folio ?? "").Replace("-", "").Trim();
                // A null filter is passed only when EsInterno() is true and no customer was given,
                // so the voucher lookup is not limited to one customer.
                int? filtroCliente = EsInterno() && clienteId <= 0 ? null : clienteId;
                clienteCR = await SolicitudPagoFacturas.ContraReciboDeFacturaAsync(db, folio, normBase, filtroCliente);
                // Comparing with crId lets a voucher being edited re-check its own invoices
                // without a conflict. When crId is null, any voucher found blocks the folio.
                if (clienteCR.HasValue && clienteCR != crId)
                {
                    var folioCR = await SolicitudPagoFacturas.FolioDeContraReciboAsync(db, clienteCR);
                    var msgCR = string.IsNullOrWhiteSpace(folioCR) ? "." : " (" + folioCR + ").";
                    return Ok(new { existe = false, mensaje = $"La factura '{folio}' ya fue utilizada en el contra recibo {clienteCR}{msgCR}" });
                }

                // This lookup is filtered by clienteId itself, not by filtroCliente.
                dynamic fila = await SolicitudPagoFacturas.DatosFacturaAsync(db, folio, normBase, clienteId);
                if (fila == null)
                    return Ok(new { existe = false, mensaje = "La factura no existe en el sistema" });

                var datos = (IDictionary<string, object>)fila;
                long clienteFactura = datos["ClienteID"] != null ? Convert.ToInt64(datos["ClienteID"]) : 0L;
                // A null or zero ClienteID counts as unowned and passes. Otherwise the owner must
                // equal clienteId, so with clienteId 0 and owner 7 the folio is rejected.
                if (clienteFactura != 0L && clienteFactura != clienteId)
                    return Ok(new { existe = false, mensaje = "La factura pertenece a otro cliente" });

                decimal monto;
                // The parse result is ignored, so an unparsable Total leaves monto at 0. Invariant
                // culture reads "1234.50" as 1234.50.
                decimal.TryParse(datos["Total"]?.ToString() ?? "0", NumberStyles.Any, CultureInfo.InvariantCulture, out monto);
                return Ok(new
                {
                    existe = true,
                    monto,
                    timbrado = !string.IsNullOrWhiteSpace(datos["UUID"]?.ToString()),
                    planta = datos["Planta"]?.ToString()?.Trim()
                });
            }
        }
        catch (Exception ex)
        {
            // Every failure still returns 200 with existe false, the same shape as a missing
            // folio. The exception is only written to the log.
            _logger.LogError(ex, "[LIGA-CR][VALIDAR-20260202_1156] Error validando folio");
            return Ok(new { existe = false, mensaje = "No se pudo validar el folio" });
        }
    }

    internal async Task ActualizarLigasFacturaContraReciboAsync(
        System.Data.IDbConnection db,
        System.Data.IDbTransaction t,
        int idCR,
        DateTime fechaCR,
        long clienteCR)
    {
        var fechaTexto = fechaCR.ToString("yyyyMMdd");
        var folioCR = $"CR{idCR}-{fechaTexto}";
        // For idCR 15, folioCR is "CR15-" followed by the yyyyMMdd date, and ligaCR adds one more
        // "CR" in front of that.
        var ligaCR = string.Concat("CR", folioCR);

        // The read uses transaction t, so detail rows written earlier in the same save are visible
        // here.
        var detalles = await SolicitudPagoFacturas.ObtenerDetallesMarcaAsync(db, t, idCR);

        foreach (var d in detalles)
        {
            // Rows with a DocumentID are linked by ID. Matching by folio is only the fallback.
            if (d.DocumentID.HasValue)
            {
                await SolicitudPagoFacturas.LigarDocumentoAContraReciboAsync(db, t, d.DocumentID.Value, ligaCR, folioCR);
                continue;
            }

            var folioNormalizado = (d.Folio ?? "").Trim();
            // Rows with a blank folio are skipped without any error.
            if (folioNormalizado.Length == 0)
                continue;

            var folioSinGuiones = folioNormalizado.Replace("-", "").Trim();

            await SolicitudPagoFacturas.LigarFacturaPorFolioAContraReciboAsync(
                db, t, folioNormalizado, folioSinGuiones, clienteCR, ligaCR, folioCR);
        }
    }

    internal async Task<ValidarFacturaResult> ValidarFacturaEnBDAsync(
        System.Data.IDbConnection db,
        System.Data.IDbTransaction? t,
        string? folio,
        long clienteId)
    {
        var normBase = (folio ?? "").Replace("-", "").Trim();
        var facturas = await SolicitudPagoFacturas.BuscarFacturasCandidatasFinalAsync(db, t, folio, normBase, clienteId);
        var activas = facturas.Where(f => f.Cancelada == 0).ToList();
        var exactos = activas.Where(f => f.Exacto == 1).ToList();

        // Exactly one exact match wins even when other active candidates exist. With no exact
        // match, a single active candidate is accepted. Two or more exact matches, or several
        // inexact ones, select nothing.
        FacturaCandidataCR? elegida = null;
        if (exactos.Count == 1) elegida = exactos[0];
        else if (exactos.Count == 0 && activas.Count == 1) elegida = activas[0];

        if (elegida != null)
            return new ValidarFacturaResult
            {
                DocumentID = elegida.DocumentID,
                FolioBd = elegida.FolioBd ?? "",
                FolioCompleto = elegida.FolioCompleto ?? ""
            };

        if (activas.Count > 1)
            return new ValidarFacturaResult { Error = $"La factura '{folio}' tiene {activas.Count} documentos con el mismo layout ({normBase}) y aun cliente activo. Revisa si son duplicados reales o si hay que conservar solo uno." };

        // Here candidates were found but every one has a nonzero Cancelada.
        if (facturas.Count > 0)
            return new ValidarFacturaResult { Error = "La factura '" + folio + "' solo existe cancelada u oculta" };

        // This is queried only when no candidate was found at all, to tell an already-used folio
        // apart from an unknown one.
        var yaUsada = await SolicitudPagoFacturas.FacturaYaUsadaEnCRAsync(db, t, folio, normBase, clienteId);
        return new ValidarFacturaResult
        {
            Error = yaUsada > 0
                ? "La factura '" + folio + "' ya esta registrada en otro contra recibo de este cliente"
                : "La factura '" + folio + "' no existe en el sistema"
        };
    }
}
