using System.Globalization;
using System.Net;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Controllers;

/// <summary>
/// API para gestión de facturas mediante SDK Microsip.
/// </summary>
public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Every database text goes through here before it enters the page, so characters like &lt;,
    /// &amp; and quotes show as text. Null becomes an empty string.
    /// </summary>
    private static string CodificarHtml(object? valor) => WebUtility.HtmlEncode(valor?.ToString() ?? "");
    /// <summary>
    /// Genera formato HTML imprimible de una factura.
    /// </summary>
    [HttpGet("formato/{documentId}")]
    public async Task<IActionResult> FormatoFactura(long documentId)
    {
        try
        {
            // Dapper opens the connection when needed, and the using declaration disposes it when
            // the method returns, including after an exception.
            using var db = new SqlConnection(_connectionString);

            // Datos de la factura/documento
            var factura = await db.QueryFirstOrDefaultAsync(@"
                    SELECT v.DocumentID, v.FolioPrefix+v.Folio AS Folio, v.DateDocument,
                        v.BusinessEntityName, v.RFC, v.SubTotal, v.TotalTax, v.TotalDiscount,
                        v.TotalRetention, v.Total, v.Currency, v.UUID, v.CFDStatusName,
                        v.SalesRep, v.Title, v.Comments, v.PaymentTermName,
                        v.[Fecha SAT] AS FechaSAT, v.StatusPaidName,
                        be.Address1, be.Address2, be.City, be.StateProvince, be.PostalCode
                    FROM vwLBSDocCustomerInvoiceList v
                    LEFT JOIN orgBusinessEntity be ON v.BusinessEntityID = be.BusinessEntityID
                    WHERE v.DocumentID = @id", new { id = documentId });

            // The item query runs only after the header is found. An unknown documentId gives 404
            // with a plain message.
            if (factura == null) return NotFound("Factura no encontrada");

            // Items del documento
            var items = await db.QueryAsync(@"
                    SELECT di.Quantity, di.UnitPrice, di.Total, di.TaxAmount, di.DiscountAmount,
                        p.ProductName, p.ProductCode, u.UnitName
                    FROM docDocumentItem di
                    INNER JOIN orgProduct p ON di.ProductID = p.ProductID
                    LEFT JOIN orgUnit u ON di.UnitID = u.UnitID
                    WHERE di.DocumentID = @id AND di.DeletedOn IS NULL
                    ORDER BY di.DocumentItemID", new { id = documentId });

            // A null date shows "--". Otherwise it is zero-padded day/month/year, independent of
            // culture.
            var fechaStr = factura.DateDocument != null ? ((DateTime)factura.DateDocument).ToString("dd/MM/yyyy") : "--";
            // A null Total, SubTotal or TotalTax makes this cast throw, so the request ends in the
            // 500 branch. The es-MX "C2" format gives, for example, 1234.5 as "$1,234.50". The
            // totals are shown as stored. The page never adds up the lines or subtracts discount
            // and retention itself.
            var total = ((double)factura.Total).ToString("C2", new CultureInfo("es-MX"));
            var subtotal = ((double)factura.SubTotal).ToString("C2", new CultureInfo("es-MX"));
            var impuestos = ((double)factura.TotalTax).ToString("C2", new CultureInfo("es-MX"));

            // Generar filas de productos
            var culture = new CultureInfo("es-MX");
            var filasProductos = "";
            // Row numbers start at 1 and follow the position in the result, not any stored line
            // number.
            int ln = 1;
            // Rows come in DocumentItemID order, with soft-deleted items left out. The inner join
            // drops any item whose product row is missing. No items leaves the table body empty.
            foreach (var item in items)
            {
                // Null quantity, price or line total shows as zero instead of failing the cast.
                // The quantity's N2 format uses the thread's current culture, not es-MX.
                double qty = item.Quantity ?? 0;
                double unitPrice = item.UnitPrice ?? 0;
                double lineTotal = item.Total ?? 0;
                filasProductos += $@"<tr>
                        <td style='text-align:center;'>{ln++}</td>
                        <td>{CodificarHtml((object?)item.ProductCode)}</td>
                        <td>{CodificarHtml((object?)item.ProductName)}</td>
                        <td style='text-align:center;'>{CodificarHtml((object?)(item.UnitName ?? "--"))}</td>
                        <td style='text-align:center;'>{qty:N2}</td>
                        <td style='text-align:right;'>{unitPrice.ToString("C2", culture)}</td>
                        <td style='text-align:right;'>{lineTotal.ToString("C2", culture)}</td>
                    </tr>";
            }

            // Generar HTML completo
            var html = $@"<!DOCTYPE html>
<html lang='es'>
<head>
    <meta charset='utf-8'>
    <title>Factura {CodificarHtml((object?)factura.Folio)}</title>
    <style>
        * {{ margin: 0; padding: 0; box-sizing: border-box; }}
        body {{ font-family: 'Segoe UI', Tahoma, sans-serif; padding: 30px; color: #333; font-size: 12px; }}
        .header {{ display: flex; justify-content: space-between; border-bottom: 3px solid #1a365d; padding-bottom: 15px; margin-bottom: 20px; }}
        .header h1 {{ font-size: 22px; color: #1a365d; }}
        .header .folio {{ font-size: 28px; font-weight: bold; color: #1a365d; }}
        .info-grid {{ display: grid; grid-template-columns: 1fr 1fr; gap: 20px; margin-bottom: 20px; }}
        .info-box {{ background: #f7fafc; border: 1px solid #e2e8f0; border-radius: 6px; padding: 12px; }}
        .info-box h3 {{ color: #1a365d; font-size: 11px; text-transform: uppercase; margin-bottom: 8px; border-bottom: 1px solid #e2e8f0; padding-bottom: 4px; }}
        .info-box p {{ margin: 3px 0; font-size: 11px; }}
        .info-box .label {{ color: #718096; }}
        table.items {{ width: 100%; border-collapse: collapse; margin-bottom: 20px; }}
        table.items th {{ background: #1a365d; color: white; padding: 8px 6px; font-size: 10px; text-transform: uppercase; }}
        table.items td {{ padding: 6px; border-bottom: 1px solid #e2e8f0; font-size: 11px; }}
        table.items tr:nth-child(even) {{ background: #f7fafc; }}
        .totals {{ display: flex; justify-content: flex-end; }}
        .totals table {{ width: 280px; }}
        .totals td {{ padding: 4px 8px; font-size: 12px; }}
        .totals .total-row {{ font-size: 16px; font-weight: bold; color: #1a365d; border-top: 2px solid #1a365d; }}
        .uuid {{ margin-top: 20px; padding: 8px; background: #edf2f7; border-radius: 4px; font-family: monospace; font-size: 10px; color: #4a5568; text-align: center; }}
        @media print {{ body {{ padding: 15px; }} .no-print {{ display: none; }} }}
    </style>
</head>
<body>
    <div class='header'>
        <div>
            <h1>DISTRIBUIDORA MODELO SA</h1>
            <p style='color:#718096;'>Factura Comercial</p>
        </div>
        <div style='text-align:right;'>
            <div class='folio'>{CodificarHtml((object?)factura.Folio)}</div>
            <p><span class='label'>Fecha:</span> {fechaStr}</p>
            <p><span class='label'>Estatus:</span> {CodificarHtml((object?)(factura.CFDStatusName ?? "Borrador"))}</p>
        </div>
    </div>
    <div class='info-grid'>
        <div class='info-box'>
            <h3>Receptor</h3>
            <p><strong>{CodificarHtml((object?)factura.BusinessEntityName)}</strong></p>
            <p><span class='label'>RFC:</span> {CodificarHtml((object?)(factura.RFC ?? "--"))}</p>
            <p><span class='label'>Dirección:</span> {CodificarHtml((object?)(factura.Address1 ?? ""))} {CodificarHtml((object?)(factura.Address2 ?? ""))}</p>
            <p><span class='label'>Ciudad:</span> {CodificarHtml((object?)(factura.City ?? ""))}, {CodificarHtml((object?)(factura.StateProvince ?? ""))} {CodificarHtml((object?)(factura.PostalCode ?? ""))}</p>
        </div>
        <div class='info-box'>
            <h3>Detalles</h3>
            <p><span class='label'>Cond. Pago:</span> {CodificarHtml((object?)(factura.PaymentTermName ?? "--"))}</p>
            <p><span class='label'>Moneda:</span> {CodificarHtml((object?)(factura.Currency ?? "MXN"))}</p>
            <p><span class='label'>Agente:</span> {CodificarHtml((object?)(factura.SalesRep ?? "--"))}</p>
            <p><span class='label'>Estatus Pago:</span> {CodificarHtml((object?)(factura.StatusPaidName ?? "--"))}</p>
        </div>
    </div>
    <table class='items'>
        <thead><tr><th>#</th><th>Código</th><th>Descripción</th><th>Unidad</th><th>Cant.</th><th>P. Unit.</th><th>Importe</th></tr></thead>
        <tbody>{filasProductos}</tbody>
    </table>
    <div class='totals'>
        <table>
            <tr><td class='label'>Subtotal:</td><td style='text-align:right;'>{subtotal}</td></tr>
            <tr><td class='label'>IVA:</td><td style='text-align:right;'>{impuestos}</td></tr>
            {(factura.TotalDiscount > 0 ? $"<tr><td class='label'>Descuento:</td><td style='text-align:right;'>-{((double)factura.TotalDiscount).ToString("C2", culture)}</td></tr>" : "")}
            {(factura.TotalRetention > 0 ? $"<tr><td class='label'>Retención:</td><td style='text-align:right;'>-{((double)factura.TotalRetention).ToString("C2", culture)}</td></tr>" : "")}
            <tr class='total-row'><td>TOTAL:</td><td style='text-align:right;'>{total}</td></tr>
        </table>
    </div>
    {(factura.UUID != null ? $"<div class='uuid'>UUID: {CodificarHtml((object?)factura.UUID)}</div>" : "")}
    {(factura.Comments != null && factura.Comments != "" ? $"<p style='margin-top:10px;font-size:11px;color:#718096;'>Observaciones: {CodificarHtml((object?)factura.Comments)}</p>" : "")}
    <div class='no-print' style='margin-top:20px;text-align:center;'>
        <button onclick='window.print()' style='padding:10px 30px;background:#1a365d;color:white;border:none;border-radius:6px;cursor:pointer;font-size:14px;'>🖨️ Imprimir</button>
    </div>
</body>
</html>";

            // This is a complete standalone page. When it is printed, the @media print rule hides
            // the element with class no-print, so the print button doesn't appear on paper.
            return Content(html, "text/html");
        }
        catch (Exception ex)
        {
            // Any failure, from the queries, the casts or the formatting, lands here. The
            // exception message goes back to the caller as the body.
            return StatusCode(500, "Error al generar formato: " + ex.Message);
        }
    }
}
