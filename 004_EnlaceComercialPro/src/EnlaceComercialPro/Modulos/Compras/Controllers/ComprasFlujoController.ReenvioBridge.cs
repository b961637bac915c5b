/*
 * Forwards purchase-order and payment actions to a bridge and logs each result. Each action reads
 * an id from the JSON body, resolves the related order id, forwards the body through the shared
 * proxy, and then logs. The accounts-payable loader computes each row's dates, overdue days and
 * bracket against a cutoff.
 */
using System.Net.Http.Json;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

// ────────────────────────────────  Controller  ──────────────────────────────

public partial class ComprasFlujoController : ControllerBase
{
    [NonAction]
    public async Task<IActionResult> ReenviarOcAlBridge(JsonElement body)
    {
        var id = JsonLong(body, "", "");
        var ocId = await ResolverOcAsync(id);
        var resultado = await ProxyAlBridge("", body, "");
        // The log call runs after the proxy and receives the same result object, so the caller
        // gets whatever the proxy produced.
        await BitacoraDeResultadoAsync("", resultado, ocId, id, null, null);
        return resultado;
    }

    [NonAction]
    public async Task<IActionResult> ReenviarOcPorIdAlBridge(JsonElement body)
    {
        var id = JsonLong(body, "");
        var ocId = await ResolverOcAsync(id);
        var resultado = await ProxyAlBridge("", body, "");
        await BitacoraDeResultadoAsync("", resultado, ocId, id, null, null);
        return resultado;
    }

    [NonAction]
    public async Task<IActionResult> ReenviarPagoAlBridge(JsonElement body)
    {
        var pagoId = JsonLong(body, "");
        var ocId = await ResolverOcDePagoAsync(pagoId);
        var resultado = await ProxyAlBridge("", body, "");
        // Unlike the order actions, the payment id is also passed as text in the last log
        // argument.
        await BitacoraDeResultadoAsync("", resultado, ocId, pagoId, null, $"{pagoId}");
        return resultado;
    }

    // ─── Cuentas Por Pagar: vencimientos, tramos y aging ────────────────

}
