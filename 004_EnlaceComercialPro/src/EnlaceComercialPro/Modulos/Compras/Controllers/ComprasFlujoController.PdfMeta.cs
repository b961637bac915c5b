/*
 * Generates a purchase order's PDF through the injected service and reports who it would be
 * emailed to and whether sending and attaching are possible. It checks the active mail accounts
 * and the SMTP configuration, and logs any exception before returning a 500.
 */
using System.Net.Http.Headers;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Facturacion;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using UglyToad.PdfPig;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    [HttpGet("{ocId:long}/pdf-meta")]
    public async Task<IActionResult> PdfMeta(long ocId,
        [FromServices] IOrdenCompraPdfService svc,
        [FromServices] SmtpEmailService email,
        [FromServices] IConfiguration cfg)
    {
        try
        {
            // A null document means the order doesn't exist and yields 404; everything below
            // assumes a document.
            var doc = await svc.GenerarAsync(ocId);
            if (doc is null) return NotFound(new { ok = false, error = "OC no encontrada." });
            // Only active accounts are kept, projected to id and address.
            var accounts = (await email.GetAccountsAsync()).Where(a => a.IsActive)
                .Select(a => new { a.AccountId, a.EmailAddress }).ToList();
            var smtpSistema = SistemaSmtpConfigurado(cfg);
            var smtpConfigurado = !string.IsNullOrWhiteSpace(cfg["SmtpMail:FromAddress"]);
            // The contact email is used only when the supplier email is null, empty or whitespace.
            var destino = string.IsNullOrWhiteSpace(doc.EmailProveedor) ? doc.EmailContacto : doc.EmailProveedor;
            // A configured FromAddress alone sets hayCuentaCorreo but not adjuntaPdf, which needs
            // an active account or the system SMTP check.
            return Ok(new
            {
                ok = true,
                doc.Folio,
                doc.Proveedor,
                para = destino,
                emailProveedor = doc.EmailProveedor,
                emailContacto = doc.EmailContacto,
                hayCuentaCorreo = accounts.Count > 0 || smtpSistema || smtpConfigurado,
                adjuntaPdf = accounts.Count > 0 || smtpSistema,
                cuentas = accounts
            });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en pdf-meta OC {Id}", ocId);
            return StatusCode(StatusCodes.Status500InternalServerError,
                new { ok = false, error = "Error al preparar el PDF." });
        }
    }
}
