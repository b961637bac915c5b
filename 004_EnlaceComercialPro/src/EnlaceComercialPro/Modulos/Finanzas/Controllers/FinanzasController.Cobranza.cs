using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Claims;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

/// <summary>
/// Controlador de finanzas: estado de cuenta de clientes y pagos sin aplicar
/// desde el módulo de cobranza web.
/// </summary>
public partial class FinanzasController : Controller
{
    /// <summary>
    /// Recibe un pago sin aplicar de un cliente, guarda el PDF adjunto y registra la captura.
    /// </summary>
    [NonAction] // no route template in the source
    [HttpPost]
    public async Task<IActionResult> ReportarPagoSinAplicar([FromBody] PagoSinAplicarRequest req)
    {
        using var conn = new SqlConnection(_connectionString);

        // Solo personal interno puede elegir el cliente; el resto usa el de su sesión.
        if (req != null && !EsInterno())
            req.ClienteId = (int)(User.ObtenerClienteIdOComparar(req.ClienteId) ?? 0);

        if (req == null || req.ClienteId <= 0)
            return BadRequest(new { error = RecursosCompartidos.Texto(25638) });

        if (req.Monto <= 0)
            return BadRequest(new { error = RecursosCompartidos.Texto(25329) });

        // Obtener RFC del cliente.
        string? clienteRfc = await ObtenerClienteRfc(conn, req.ClienteId);

        // No se permite reportar pago para un cliente inexistente.
        if (clienteRfc == null)
            return BadRequest(new { error = RecursosCompartidos.Texto(25348) });

        string empresaKey = (HttpContext?.RequestServices?.GetService(typeof(ICompanyContext)) as ICompanyContext)?.EmpresaActual ?? RecursosCompartidos.Texto(9189);
        string empresaKeySafe = RecursosCompartidos.SanitizeToken(empresaKey, RecursosCompartidos.Texto(9190), RecursosCompartidos.Texto(8897));

        // Validación de PdfBase64: base64 válido, tamaño máximo y firma de PDF.
        byte[]? pdfBytes = null;
        if (!string.IsNullOrWhiteSpace(req.PdfBase64))
        {
            try { pdfBytes = Convert.FromBase64String(req.PdfBase64); }
            catch { return BadRequest(RecursosCompartidos.Texto(25639)); }

            if (pdfBytes.Length > RecursosCompartidos.Numero(5493))
                return BadRequest(RecursosCompartidos.Texto(25364));

            if (pdfBytes.Length < 5 || pdfBytes[0] != RecursosCompartidos.Numero(1342) || pdfBytes[1] != RecursosCompartidos.Numero(2970) || pdfBytes[2] != RecursosCompartidos.Numero(1373) || pdfBytes[3] != RecursosCompartidos.Numero(1375) || pdfBytes[4] != RecursosCompartidos.Numero(1350))
                return BadRequest(RecursosCompartidos.Texto(12606));
        }

        string reportadoPor = User?.Claims?.FirstOrDefault(c => c.Type == RecursosCompartidos.Texto(6182))?.Value
                              ?? (User?.Identity?.Name ?? RecursosCompartidos.Texto(3182));

        string? pdfUrl = null;

        try
        {
            await conn.OpenAsync();

            // Reserva y captura dentro de una misma transacción.
            // Si cualquier paso falla, se revierte todo.
            using var tx = conn.BeginTransaction();
            try
            {
                int siguiente = await ReservarFolioWebVersionado(conn, tx, req.ClienteId);
                string rutaPdf = RecursosCompartidos.Texto(25324);

                // Guardar el PDF adjunto en disco, por empresa, cliente y año.
                if (pdfBytes != null)
                {
                    string rfcCliente = RecursosCompartidos.SanitizeToken((req.DatosExtraidos?.Rfc ?? RecursosCompartidos.Texto(25365)) + RecursosCompartidos.Texto(8897) + clienteRfc, RecursosCompartidos.Texto(9190), RecursosCompartidos.Texto(8897));
                    string dir = Path.Combine(_rutaDocumentosXml, RecursosCompartidos.Texto(9743), empresaKeySafe, rfcCliente, DateTime.Now.Year.ToString());
                    if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
                    string pdfNombre = RecursosCompartidos.Texto(25362) + DateTime.Now.ToString(RecursosCompartidos.Texto(11109)) + RecursosCompartidos.Texto(25640) + siguiente + RecursosCompartidos.Texto(9291);
                    rutaPdf = Path.Combine(dir, pdfNombre);
                    await System.IO.File.WriteAllBytesAsync(rutaPdf, pdfBytes);
                    pdfUrl = rutaPdf;
                }

                string nuevaCuenta = RecursosCompartidos.Texto(25641) + DateTime.Now.ToString(RecursosCompartidos.Texto(11109)) + RecursosCompartidos.Texto(3247) + siguiente;
                var datosJsonFinal = new { folioRecepcion = nuevaCuenta, idContraRecibo = siguiente, monto = req.Monto, cliente = clienteRfc, clienteId = req.ClienteId, detalles = new List<object>(), datosExtraidos = req.DatosExtraidos, esParcial = true, mensaje = RecursosCompartidos.Texto(25642) };
                await GuardarRespaldoPago(conn, siguiente, nuevaCuenta, req.Monto, rutaPdf, JsonSerializer.Serialize(datosJsonFinal), reportadoPor, empresaKey, null, tx);

                tx.Commit();
                return Ok(datosJsonFinal);
            }
            catch
            {
                try { tx.Rollback(); } catch { }
                throw;
            }
        }
        catch (Exception ex)
        {
            if (pdfUrl != null) { try { System.IO.File.Delete(pdfUrl); } catch { } }
            _logger.LogError(ex, RecursosCompartidos.Texto(25643));
            return BadRequest(new { error = RecursosCompartidos.Texto(25644) });
        }
    }

    /// <summary>
    /// Devuelve el estado de cuenta de un cliente en PDF.
    /// </summary>
    [NonAction] // no route template in the source
    [HttpGet]
    public async Task<IActionResult> DescargarEstadoCuenta(int clienteId, string? inicio = null, string? fin = null, string? tipo = null, int? diasManual = null)
    {
        try
        {
            // Solo personal interno puede elegir el cliente; el resto usa el de su sesión.
            if (!EsInterno())
                clienteId = (int)(User.ObtenerClienteIdOComparar(clienteId) ?? 0);

            var estado = await FinanzasEstadoCuentaService.ObtenerEstadoCuentaCompletoAsync(
                _connectionString, clienteId, inicio, fin,
                tipo == RecursosCompartidos.Texto(13076), diasManual);

            if (estado == null)
                return Content(RecursosCompartidos.Texto(25645));

            return GenerarEstadoCuentaPdf(estado);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, RecursosCompartidos.Texto(25646), clienteId);
            return Content(RecursosCompartidos.Texto(25647));
        }
    }
}
