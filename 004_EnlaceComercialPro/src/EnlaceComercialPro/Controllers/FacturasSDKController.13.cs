using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Controllers
{
    [Route("api/facturas-sdk")]
    [ApiController]
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
    public partial class FacturasSDKController : ControllerBase
    {
        /// <summary>
        /// Access is limited by the controller-level roles and module requirement.
        /// </summary>
        [HttpGet("acuse-cancelacion/{documentId}")]
        public async Task<IActionResult> AcuseCancelacion(long documentId)
        {
            try
            {
                // The connection is disposed when the try block exits, including on the early
                // returns.
                using var db = new SqlConnection(_connectionString);
                // The issuer is the first business entity with a non-empty certificate file. If
                // none has one, the cross join yields no rows and the request ends in NotFound. A
                // document whose customer row is missing also ends in NotFound, because the
                // customer join is inner.
                var doc = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                    SELECT 
                        d.DocumentID,
                        ISNULL(d.FolioPrefix,'') + ISNULL(d.Folio,'') AS DocFolio,
                        d.DateDocument,
                        d.Total,
                        d.CancelledOn,
                        b.OfficialName AS Cliente,
                        b.BusinessEntityKey AS RFCCliente,
                        c.CFDIFolioFiscal AS UUID,
                        c.CFDiCancellationReasonID AS MotivoCancelacion,
                        c.CFDiCancellationReplacementFolio AS UUIDSustituto,
                        e.BusinessEntityKey AS RFCEmisor,
                        e.OfficialName AS NombreEmisor
                    FROM docDocument d WITH(NOLOCK)
                    INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON d.BusinessEntityID = b.BusinessEntityID
                    LEFT JOIN docDocumentCFD c WITH(NOLOCK) ON d.DocumentID = c.DocumentID
                    CROSS JOIN (SELECT TOP 1 be.BusinessEntityKey, be.OfficialName 
                                FROM orgBusinessEntity be WITH(NOLOCK) 
                                INNER JOIN orgBusinessEntityCFD bc WITH(NOLOCK) ON be.BusinessEntityID = bc.BusinessEntityID
                                WHERE bc.CSDFileCER IS NOT NULL AND bc.CSDFileCER <> '') e
                    WHERE d.DocumentID = @documentId", new { documentId });

                if (doc == null) return NotFound(new { error = "Documento no encontrado." });
                // This check must come after the null check above. Only cancelled documents get a
                // receipt, and every later cast of CancelledOn depends on it being non-null.
                if (doc.CancelledOn == null) return BadRequest(new { error = "Este documento no está cancelado." });

                // Only codes 01 to 04 get a description. Any other non-null code is shown as
                // stored, and a null code is shown as "02 - No especificado".
                string motivoDesc = doc.MotivoCancelacion switch
                {
                    "01" => "01 - Comprobante emitido con errores con relación",
                    "02" => "02 - Comprobante emitido con errores sin relación",
                    "03" => "03 - No se llevó a cabo la operación",
                    "04" => "04 - Operación nominativa relacionada en factura global",
                    _ => doc.MotivoCancelacion ?? "02 - No especificado"
                };

                // Shown with day first and a 24-hour clock, e.g. "05/03/2024 14:07:09".
                string fechaCancelacion = ((DateTime)doc.CancelledOn).ToString("dd/MM/yyyy HH:mm:ss");
                string fechaDocumento = doc.DateDocument != null ? ((DateTime)doc.DateDocument).ToString("dd/MM/yyyy") : "--";
                // A null Total throws on this cast and ends in the 500 response. The es-MX culture
                // gives output such as 1234.5 → "$1,234.50".
                string totalFormateado = ((decimal)doc.Total).ToString("C2", new System.Globalization.CultureInfo("es-MX"));
                string uuid = (string)(doc.UUID ?? "Sin UUID");
                // Both a null replacement folio and an empty one show as "N/A".
                string uuidSustituto = !string.IsNullOrEmpty(doc.UUIDSustituto?.ToString()) ? doc.UUIDSustituto : "N/A";

                // In this verbatim interpolated string, CSS braces are doubled so they are not
                // read as holes. Every value taken from the database goes through EncodeHtmlText.
                // The script opens the print dialog as soon as the page loads.
                string html = $@"<!DOCTYPE html>
<html lang='es'>
<head>
    <meta charset='utf-8'>
    <title>Acuse de Cancelación - {EncodeHtmlText(doc.DocFolio)}</title>
    <style>
        * {{ margin: 0; padding: 0; box-sizing: border-box; }}
        body {{ font-family: 'Segoe UI', Tahoma, sans-serif; padding: 40px; background: #fff; color: #1a1a2e; font-size: 13px; }}
        .header {{ text-align: center; border-bottom: 3px solid #dc3545; padding-bottom: 20px; margin-bottom: 30px; }}
        .header h1 {{ font-size: 22px; color: #dc3545; margin-bottom: 4px; }}
        .header p {{ color: #666; font-size: 12px; }}
        .empresa {{ background: #f8f9fa; padding: 15px; border-radius: 8px; margin-bottom: 20px; }}
        .empresa h3 {{ font-size: 14px; color: #333; margin-bottom: 4px; }}
        .empresa p {{ font-size: 12px; color: #666; }}
        .section {{ margin-bottom: 20px; }}
        .section-title {{ font-size: 13px; font-weight: 700; color: #dc3545; text-transform: uppercase; letter-spacing: 1px; border-bottom: 1px solid #eee; padding-bottom: 6px; margin-bottom: 12px; }}
        table {{ width: 100%; border-collapse: collapse; }}
        table td {{ padding: 8px 12px; border-bottom: 1px solid #eee; }}
        table td:first-child {{ font-weight: 600; color: #555; width: 200px; }}
        table td:last-child {{ color: #1a1a2e; }}
        .uuid {{ font-family: 'Courier New', monospace; font-size: 14px; font-weight: 700; color: #dc3545; background: #fff5f5; padding: 6px 10px; border-radius: 4px; display: inline-block; }}
        .stamp {{ text-align: center; margin-top: 40px; padding-top: 20px; border-top: 2px dashed #ccc; }}
        .stamp p {{ font-size: 11px; color: #999; }}
        .badge-cancel {{ display: inline-block; background: #dc3545; color: #fff; padding: 4px 16px; border-radius: 20px; font-weight: 700; font-size: 12px; }}
        @@media print {{ body {{ padding: 20px; }} }}
    </style>
</head>
<body>
    <div class='header'>
        <h1>ACUSE DE CANCELACIÓN</h1>
        <p>Comprobante Fiscal Digital por Internet (CFDI 4.0)</p>
    </div>

    <div class='empresa'>
        <h3>{EncodeHtmlText(doc.NombreEmisor)}</h3>
        <p>RFC: {EncodeHtmlText(doc.RFCEmisor)}</p>
    </div>

    <div class='section'>
        <div class='section-title'>Datos del Comprobante Cancelado</div>
        <table>
            <tr><td>Folio</td><td><strong>{EncodeHtmlText(doc.DocFolio)}</strong></td></tr>
            <tr><td>UUID (Folio Fiscal)</td><td><span class='uuid'>{EncodeHtmlText(uuid)}</span></td></tr>
            <tr><td>Fecha de Emisión</td><td>{fechaDocumento}</td></tr>
            <tr><td>Total del Documento</td><td><strong>{totalFormateado}</strong></td></tr>
            <tr><td>Estatus</td><td><span class='badge-cancel'>CANCELADO</span></td></tr>
        </table>
    </div>

    <div class='section'>
        <div class='section-title'>Datos del Receptor</div>
        <table>
            <tr><td>Razón Social</td><td>{EncodeHtmlText(doc.Cliente)}</td></tr>
            <tr><td>RFC</td><td>{EncodeHtmlText(doc.RFCCliente)}</td></tr>
        </table>
    </div>

    <div class='section'>
        <div class='section-title'>Datos de la Cancelación</div>
        <table>
            <tr><td>Fecha de Cancelación</td><td><strong>{fechaCancelacion}</strong></td></tr>
            <tr><td>Motivo de Cancelación</td><td>{EncodeHtmlText(motivoDesc)}</td></tr>
            <tr><td>UUID Sustituto</td><td>{EncodeHtmlText(uuidSustituto)}</td></tr>
        </table>
    </div>

    <div class='stamp'>
        <p>Documento generado por Enlace Comercial Pro el {DateTime.Now:dd/MM/yyyy HH:mm:ss}</p>
        <p>Este acuse es un comprobante interno de cancelación. Para verificar el estatus oficial consulte el portal del SAT.</p>
    </div>

    <script>window.onload = function() {{ window.print(); }}</script>
</body>
</html>";
                return Content(html, "text/html");
            }
            catch (Exception ex) { return StatusCode(500, new { error = "Error generando acuse: " + ex.Message }); }
        }

        /// <summary>
        /// Null becomes an empty string, and markup characters in stored text are escaped before
        /// insertion.
        /// </summary>
        private static string EncodeHtmlText(object value)
        {
            return System.Net.WebUtility.HtmlEncode(value?.ToString() ?? string.Empty);
        }
    }
}
