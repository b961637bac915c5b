/*
 * Builds a printable HTML page for one order. It loads the order header with its customer name,
 * plus a company name, then reads the stored line-item JSON in either of two shapes into uniform
 * items. Each line is numbered and priced, and its text is HTML-encoded. The result is rendered
 * through a Scriban template read from a fixed disk path. The lines feed a running quantity total,
 * and both go into one anonymous model for the template.
 */
using System.Net;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Calendar.v3;
using Google.Apis.Calendar.v3.Data;
using Google.Apis.Services;
using MailKit;
using MailKit.Net.Smtp;
using MailKit.Search;
using MailKit.Security;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MimeKit;
using Scriban;

namespace EnlaceComercialPro.Controllers;

public partial class ContraReciboController : Controller
{
    [HttpGet("api/pedidos/{id}/imprimir")]
    public async Task<IActionResult> ImprimirPedidoHtml(int id)
    {
        using var cn = new SqlConnection(_connectionString);
        // The result is dynamic, so columns such as DetalleJSON, Planta and FechaPedido are
        // resolved only at runtime. It is null when no order has this id.
        dynamic? header = await cn.QueryFirstOrDefaultAsync(
            """
                SELECT p.*, b.OfficialName AS Cliente 
                FROM ECP_Pedidos p 
                INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON p.BusinessEntityID = b.BusinessEntityID 
                WHERE p.IdPedido = @id
                """,
            new { id }
        );

        if (header is null)
            return NotFound("Pedido no encontrado.");

        // The company name comes from business entity 1. It may be null, and the model falls back
        // to a default name.
        string? nombreEmpresa = await cn.QueryFirstOrDefaultAsync<string>(
            "SELECT TOP 1 OfficialName FROM orgBusinessEntity WHERE BusinessEntityID = 1"
        );

        var items = new List<dynamic>();
        // Any parse error is logged and swallowed, so the page still renders with whatever items
        // were added before the failure.
        try
        {
            // A null DetalleJSON becomes an empty array, which gives a page with no lines.
            string json = (string)(header.DetalleJSON ?? "[]");
            using JsonDocument doc = JsonDocument.Parse(json);
            JsonElement root = doc.RootElement;

            if (root.ValueKind == JsonValueKind.Array)
            {
                // The array shape uses the keys Codigo, Descripcion, Cantidad and PrecioUnitario.
                // A missing key gives "" or 0. Numbers go through ToString and then
                // Convert.ToDecimal with the current culture.
                var flatList = JsonSerializer.Deserialize<
                    List<Dictionary<string, object>>
                >(json);
                if (flatList != null)
                {
                    foreach (Dictionary<string, object> i in flatList)
                    {
                        items.Add(
                            new
                            {
                                Codigo = i.TryGetValue("Codigo", out object? c)
                                    ? c?.ToString()
                                    : "",
                                Descripcion = i.TryGetValue("Descripcion", out object? d)
                                    ? d?.ToString()
                                    : "",
                                Cantidad = i.TryGetValue("Cantidad", out object? cant)
                                    ? Convert.ToDecimal(cant?.ToString() ?? "0")
                                    : 0m,
                                PrecioUnitario = i.TryGetValue(
                                    "PrecioUnitario",
                                    out object? p
                                )
                                    ? Convert.ToDecimal(p?.ToString() ?? "0")
                                    : 0m,
                            }
                        );
                    }
                }
            }
            else if (
                root.ValueKind == JsonValueKind.Object
                && root.TryGetProperty("items", out JsonElement itemsElem)
            )
            {
                // The object shape reads sku, desc and qty. Its price is always 0, and qty counts
                // only when it is a JSON number. If "items" is not an array, EnumerateArray throws
                // and the catch above handles it.
                foreach (JsonElement i in itemsElem.EnumerateArray())
                {
                    items.Add(
                        new
                        {
                            Codigo = i.TryGetProperty("sku", out JsonElement sku)
                                ? sku.ToString()
                                : "",
                            Descripcion = i.TryGetProperty("desc", out JsonElement desc)
                                ? desc.ToString()
                                : "",
                            Cantidad = i.TryGetProperty("qty", out JsonElement qty)
                            && qty.ValueKind == JsonValueKind.Number
                                ? qty.GetDecimal()
                                : 0m,
                            PrecioUnitario = 0m,
                        }
                    );
                }
            }
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Error silenciado en UnknownMethod");
        }

        // The lambda below captures totalG. ToList runs it, so the sum is complete before the
        // model is built.
        decimal totalG = 0;
        var lines = items
            .Select((i, idx) =>
            {
                decimal cantidad = (decimal?)i.Cantidad ?? 0m;
                decimal precio = (decimal?)i.PrecioUnitario ?? 0m;
                // Quantities are summed, not amounts. For example, quantities 2 and 3.5 give 5.5,
                // shown as "5.50".
                totalG += cantidad;
                // Partida is 1-based. Importe is quantity times price; for example, 2 × 10 gives
                // 20, formatted as currency in the current culture.
                return new
                {
                    Partida = idx + 1,
                    Cantidad = cantidad,
                    Codigo = (object?)EncodeText((object?)i.Codigo),
                    Descripcion = (object?)EncodeText((object?)i.Descripcion),
                    PrecioUnitario = precio.ToString("C2"),
                    Importe = (cantidad * precio).ToString("C2"),
                };
            })
            .ToList();

        // Each header text is encoded with a fallback. With no FechaPedido, Fecha uses the current
        // date and Hora is empty.
        var templateData = new
        {
            Pedido = new
            {
                Folio = id,
                Cliente = (object?)EncodeText((object?)(header.Cliente ?? "CLIENTE")),
                Empresa = EncodeText(nombreEmpresa ?? "ENLACE COMERCIAL PRO"),
                Planta = (object?)EncodeText((object?)(header.Planta ?? "-")),
                Fecha = ((DateTime?)header.FechaPedido ?? DateTime.Now).ToString(
                    "dd/MM/yyyy"
                ),
                Hora = ((DateTime?)header.FechaPedido)?.ToString("HH:mm") ?? "",
                Status = (object?)EncodeText((object?)(header.Estatus ?? "CREADO")),
                Notas = (object?)EncodeText((object?)(header.NotasCliente ?? "")),
            },
            Lineas = lines,
            TotalG = totalG.ToString("N2"),
        };

        string templatePath =
            @"C:\EnlaceComercialPro\Plantillas\RemisionPedido.html";
        // A missing template returns a plain-text message with the path, not an error status.
        if (!System.IO.File.Exists(templatePath))
            return Content($"No se encontró la plantilla en: {templatePath}");

        string templateText = await System.IO.File.ReadAllTextAsync(templatePath);
        Template template = Template.Parse(templateText);

        // Scriban exposes model members under its default renamer, so a template refers to names
        // such as precio_unitario.
        string renderedHtml = await template.RenderAsync(templateData);

        return Content(renderedHtml, "text/html");
    }

    /// <summary>
    /// Null stays null. Any other value is HTML-escaped from its ToString, so the template must not
    /// encode it again.
    /// </summary>
    private static string? EncodeText(object? value) =>
        value is null ? null : WebUtility.HtmlEncode(value.ToString());
}
