/*
 * Members of ComprasFlujoController that the OrdenesYPago piece (purchase-order list and supplier payment) calls
 * and that stand in no piece, written from their callers: the list is the module's order list
 * (ComprasListadosDatos.OrdenesAsync); the payment core is the built batch payment (POST procesar,
 * the PagoFacturas piece) on the same body ({ montos: [{ docId, monto }], comentario, fechaDocumento, xml }), and the
 * trace records the amounts per invoice, the payment document the bridge created and the comment as its
 * reference. The order-status codes the list filters by are not in the source: the set is compile-only
 * and empty, so a status filter is refused.
 */
using System.Data;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static readonly HashSet<string> _estatusOc = new(StringComparer.OrdinalIgnoreCase);

    private static Task<(List<object> items, int total, OcKpiRow kpis)> ListarOrdenesAsync(IDbConnection db, bool soloPendientes,
        string? search, int idPlanta, DateTime? desde, DateTime? hasta, long proveedorId, string? estatus, int offset, int limit, string saldoRealF) =>
        ComprasListadosDatos.OrdenesAsync(db, soloPendientes, search ?? "", idPlanta, desde, hasta, proveedorId,
            string.IsNullOrEmpty(estatus) ? null : estatus, offset, limit, saldoRealF);

    private async Task<IActionResult> PagoProveedorCore(JsonElement body, PagoProveedorTraza traza)
    {
        var resultado = await Procesar(body);
        var (ok, _, datos) = InfoResultado(resultado);
        if (!ok) return resultado;
        if (body.TryGetProperty("montos", out var montos) && montos.ValueKind == JsonValueKind.Array)
            foreach (var m in montos.EnumerateArray())
            {
                var docId = JsonLong(m, "docId");
                var monto = JsonDec(m, "monto") ?? 0m;
                if (docId > 0) traza.MontosPorFactura[docId] = (traza.MontosPorFactura.TryGetValue(docId, out var p) ? p : 0m) + Math.Round(monto, 2, MidpointRounding.AwayFromZero);
            }
        traza.IdPago = JsonLong(datos, "docId");
        var comentario = body.TryGetProperty("comentario", out var c) && c.ValueKind == JsonValueKind.String ? (c.GetString() ?? "").Trim() : "";
        traza.Referencia = comentario.Length == 0 ? null : comentario;
        return resultado;
    }
}

/// <summary>Lo que el pago a proveedor deja para la bitácora: el pago creado, su referencia y el monto por factura.</summary>
internal sealed class PagoProveedorTraza
{
    public long IdPago { get; set; }
    public string? Referencia { get; set; }
    public Dictionary<long, decimal> MontosPorFactura { get; } = new();
}
