/*
 * Caps each invoice line's quantity at what was delivered for its product. The positive delivered
 * amount per product is handed out across the lines in list order, each line taking up to its own
 * quantity. A flag reports whether any line got less than it asked for.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Regla pura por unidades para pedidos facturados (CON PREPARACIÓN) – la entrega por producto es lo que
/// determina lo pagable: el cliente paga solo lo que recibió.
/// </summary>
public static class PedidoFacturaEntregado
{
    /// <summary>
    /// Reparto en cascada del entregado por producto a través de los renglones
    /// de factura en orden ascendente: cada línea toma lo que falta y conserva
    /// el resto del producto para las siguientes. Con entrega total el total es
    /// exacto; con producto entregado en exceso no habría ninguna línea que
    /// manejara ese producto en este pedido (huérfano), por lo que nunca rebasa
    /// ni siquiera con un solo renglón.
    /// Devuelve los surtidos por línea y si algún producto quedó en exceso
    /// (informativo); en exceso gana el surtido de corte.
    /// </summary>
    public static (decimal[] Surtido, bool Exceso) Limitar(IReadOnlyList<(long Prod, decimal Surt)>? partidas,
        IDictionary<long, decimal>? entregadoPorProducto)
    {
        var surtido = new decimal[partidas?.Count ?? 0];
        if (partidas == null) return (surtido, false);

        decimal totalEntregado = 0;
        if (entregadoPorProducto != null)
            foreach (var kv in entregadoPorProducto)
                if (kv.Value > 0) totalEntregado += kv.Value;

        // With nothing positive delivered (a null or empty map, or all values zero or negative),
        // every line keeps its own quantity and the flag stays false.
        if (totalEntregado <= 0)
        {
            for (var i3 = 0; i3 < partidas.Count; i3++) surtido[i3] = partidas[i3].Surt;
            return (surtido, false);
        }

        var rem = new Dictionary<long, decimal>();
        if (entregadoPorProducto != null)
            foreach (var kv in entregadoPorProducto)
                rem[kv.Key] = kv.Value > 0 ? kv.Value : 0;

        var exceso = false;
        for (var i = 0; i < partidas.Count; i++)
        {
            var (prod, surtInt) = partidas[i];
            // A product missing from the map reads as zero remaining, so its lines drop to 0 and
            // raise the flag. For example, lines (A,5), (A,4), (B,3) with A=7 and B=3 delivered
            // give 5, 2, 3 and true.
            rem.TryGetValue(prod, out var r);
            var q = surtInt <= r ? surtInt : r; // nunca en negativo
            // A negative requested quantity ends up as 0 here without raising the flag.
            if (q < 0) q = 0;
            surtido[i] = q;
            rem[prod] = r - q;
            if (q < surtInt) exceso = true;
        }
        return (surtido, exceso);
    }
}
