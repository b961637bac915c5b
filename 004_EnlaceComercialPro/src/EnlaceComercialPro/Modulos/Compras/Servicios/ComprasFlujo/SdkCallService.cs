/*
 * Forwards a request of the purchase screens to the ERP bridge (the SDK service) and hands its reply
 * back as it came: JSON stays JSON with the bridge's status, any other text goes out as text. The
 * query text travels in the X-Consulta header beside the body.
 */
using System.Text;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class SdkCallService
{
    internal static async Task<IActionResult> ProxyTexto(HttpContext ctx, HttpMethod metodo, string ruta, string cuerpoJson, string consulta)
    {
        var factory = ctx.RequestServices.GetRequiredService<BridgeHttpClientFactory>();
        using var client = factory.Create();
        using var req = new HttpRequestMessage(metodo, ruta) { Content = new StringContent(cuerpoJson ?? "{}", Encoding.UTF8, "application/json") };
        if (!string.IsNullOrWhiteSpace(consulta)) req.Headers.TryAddWithoutValidation("X-Consulta", consulta);
        using var resp = await client.SendAsync(req, ctx.RequestAborted);
        var texto = await resp.Content.ReadAsStringAsync(ctx.RequestAborted);
        var tipo = resp.Content.Headers.ContentType?.MediaType ?? "application/json";
        return new ContentResult { Content = texto, ContentType = tipo, StatusCode = (int)resp.StatusCode };
    }
}
