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

    public async Task<IActionResult> ReenviarOcPorIdAlBridge(JsonElement body)
    {
        var id = JsonLong(body, "");
        var ocId = await ResolverOcAsync(id);
        var resultado = await ProxyAlBridge("", body, "");
        await BitacoraDeResultadoAsync("", resultado, ocId, id, null, null);
        return resultado;
    }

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

    /// <summary>
    /// Un renglón de FacturasP con todas las INCIDENCIAS ya calculadas
    /// (vencimiento real, autorización vigente, tramo y fecha de pago esperada).
    /// </summary>
    private static async Task<List<CxpFila>> CargarCxpAsync(SqlConnection db, DateTime corte)
    {
        var filas = await LeerFilasCxpAsync(db,
            FolioSql("", ""), FolioSql("", ""), FolioSql("", ""), SaldoRealSql(""));
        foreach (var f in filas)
        {
            // A row counts as authorized only when the state matches and a payment date exists.
            bool autorizada = string.Equals(f.AutEstado, "", StringComparison.OrdinalIgnoreCase)
                && f.AutFechaPago.HasValue;
            DateTime? agenda = autorizada ? null : f.ProxAgenda;
            // The due date falls back in order: term date, then the schedule (skipped when
            // authorized), then document date.
            f.Vence = (f.FechaPlazo ?? agenda ?? f.FechaDoc).Date;
            // The null-forgiving operator holds because autorizada requires HasValue.
            f.FechaPagoEsperada = (autorizada ? f.AutFechaPago!.Value : f.ProxAgenda ?? f.Vence).Date;
            // For a cutoff on the 10th and a due date on the 3rd, this gives 7. It is negative
            // when the row is not yet due.
            f.DiasVencido = (corte.Date - f.Vence).Days;
            f.Tramo = TramoDe(f.DiasVencido);
        }
        return filas;
    }
}
