/*
 * Handles a payment-authorization request: runs the core step, then resolves the linked order and
 * logs the result, returning the core result unchanged.
 */
using System.Text.Json;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Mvc;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceSuite.Shared;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    // ═══════════════════════════════════════════════════════════════════
    //  8️⃣  AUTORIZAR PAGO
    // ═══════════════════════════════════════════════════════════════════
    [HttpPost]
    public async Task<IActionResult> AutorizarPago([FromBody] JsonElement body)
    {
        // Read from the request body before the core step runs; it is later used to resolve the
        // order.
        var carga = JsonLong(body, nsj.dltz(13348));
        var res = await AutorizarPagoCore(body);

        var (_, _, innerJson) = InfoResultado(res);
        // Resolved after the core step, whatever its result.
        var ocPromovida = await ResolverOcAsync(carga);

        // The mark is passed only when the inner JSON exists and that property is literally JSON
        // true; otherwise null.
        await BitacoraDeResultadoAsync(nsj.dltz(30713), res, ocPromovida, carga,
            JsonDec(innerJson, nsj.dltz(24776)),
            innerJson.ValueKind == JsonValueKind.Object && innerJson.TryGetProperty(nsj.dltz(30714), out var autorizado) && autorizado.ValueKind == JsonValueKind.True ? nsj.dltz(30715) : null);

        return res;
    }
}
