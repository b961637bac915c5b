/*
 * Proxies purchase-document uploads to a remote SDK REST service: one endpoint previews a single
 * file, one submits a batch import, and one queries progress by numeric id. Each action takes the
 * instance name from HttpContext.Items (default "1") and the signed-in user name, and builds the
 * target URL from the base address resolved from configuration. It then sends the request with a
 * new HttpClient carrying the bearer token from SdkBearer. The remote body is returned as
 * application/json with the controller's default success status.
 */
using System.Collections.Concurrent;
using System.Net.Http.Json;
using System.Text.Json;
using System.Text.Json.Nodes;
using Dapper;
using EnlaceComercialPro.ApiClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

/// <summary>
/// Superficie API del SDK Enlace para el modulo Facturas SDK.
/// </summary>
public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Buffers the whole upload in memory and sends it as one multipart part named "archivo" with
    /// content type application/pdf, whatever the real file type is. Options travel in the query
    /// string, and the text values are escaped.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpPost("preview")]
    [RequestSizeLimit(30 * 1024 * 1024)]
    public async Task<IActionResult> Preview([FromForm] IFormFile archivo, [FromForm] string tipoSalida = "Factura", [FromForm] int centroCoste = 2)
    {
        // An empty or missing upload is rejected before any remote call is made.
        if (archivo == null || archivo.Length == 0) return BadRequest(new { error = "Archivo requerido" });
        using var ms = new MemoryStream();
        await archivo.CopyToAsync(ms);
        // Falls back to "1" when the item is absent or is not a string.
        var instancia = HttpContext.Items["EnlaceInstanceName"] as string ?? "1";
        var usuarioPortal = User.Identity?.Name ?? "";
        var url = $"{EnlaceApiBaseResolver.GetApiBase(_configuration)}/sdkconrest/compras/archivo/preview?instancia={instancia}&usuario_portal={Uri.EscapeDataString(usuarioPortal)}&tipoSalida={Uri.EscapeDataString(tipoSalida)}&centroCoste={centroCoste}";
        var fileContent = new ByteArrayContent(ms.ToArray());
        fileContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/pdf");
        using var form = new MultipartFormDataContent();
        // A missing file name is sent as "doc.pdf".
        form.Add(fileContent, "archivo", archivo.FileName ?? "doc.pdf");
        using var http = new HttpClient();
        SdkBearer.Apply(http);
        var r = await http.PostAsync(url, form);
        var body = await r.Content.ReadAsStringAsync();
        return Content(body, "application/json");
    }

    /// <summary>
    /// Unlike Preview, the files are not buffered first. Each one is streamed straight from the
    /// request, and the user and instance are sent as headers rather than in the query string.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpPost("importar-lote")]
    [RequestSizeLimit(30 * 1024 * 1024)]
    public async Task<IActionResult> ImportarLote([FromForm] IFormFileCollection archivos, [FromForm] string tipoSalida = "Factura", [FromForm] int centroCoste = 2, [FromForm] int? globalWorkerId = null, [FromForm] string? cuadreMetodo = null)
    {
        if (archivos == null || archivos.Count == 0) return BadRequest(new { error = "Archivos requeridos" });
        var instancia = HttpContext.Items["EnlaceInstanceName"] as string ?? "1";
        var usuarioPortal = User.Identity?.Name ?? "";
        var url = $"{EnlaceApiBaseResolver.GetApiBase(_configuration)}/sdkconrest/compras/importar-lote";
        using var form = new MultipartFormDataContent();
        // Every file is added under the same part name "archivos", so the remote side receives
        // them as one list in upload order.
        foreach (var archivo in archivos)
        {
            // These streams are read during PostAsync, so the form must stay alive until the call
            // returns.
            var fileContent = new StreamContent(archivo.OpenReadStream());
            fileContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/pdf");
            form.Add(fileContent, "archivos", archivo.FileName ?? "doc.pdf");
        }
        using var http = new HttpClient();
        SdkBearer.Apply(http);
        http.DefaultRequestHeaders.Add("X-Usuario-Login", usuarioPortal ?? "");
        http.DefaultRequestHeaders.Add("X-Instancia", instancia ?? "");
        // The role header is always "Administrador", whichever of the three authorized roles the
        // caller has.
        http.DefaultRequestHeaders.Add("X-Rol", "Administrador");
        var r = await http.PostAsync(url, form);
        var body = await r.Content.ReadAsStringAsync();
        return Content(body, "application/json");
    }

    /// <summary>
    /// Sends the id in the path with the same identity headers as ImportarLote and forwards the
    /// reply unchanged.
    /// </summary>
    [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
    [HttpGet("progreso/{id}")]
    public async Task<IActionResult> Progreso(long id)
    {
        var instancia = HttpContext.Items["EnlaceInstanceName"] as string ?? "1";
        var usuarioPortal = User.Identity?.Name ?? "";
        var url = $"{EnlaceApiBaseResolver.GetApiBase(_configuration)}/sdkconrest/compras/progreso/{id}";
        using var http = new HttpClient();
        SdkBearer.Apply(http);
        http.DefaultRequestHeaders.Add("X-Usuario-Login", usuarioPortal ?? "");
        http.DefaultRequestHeaders.Add("X-Instancia", instancia ?? "");
        http.DefaultRequestHeaders.Add("X-Rol", "Administrador");
        var r = await http.GetAsync(url);
        var body = await r.Content.ReadAsStringAsync();
        return Content(body, "application/json");
    }
}
