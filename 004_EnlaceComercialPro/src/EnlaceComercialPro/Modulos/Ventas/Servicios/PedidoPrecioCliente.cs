/*
 * Computes a line's unit price and discount percentage from a price record held as a string-keyed
 * dictionary. In tier mode 1, the quantity picks a discount from the ranges, which is applied to
 * the effective list price. Otherwise the list price is used as is.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>
/// Cálculo del precio que el vendedor ve al crear el pedido para un cliente con
/// precio específico – espejo de VentasPrecioClienteLib.CalcularMontoPedido, para
/// que el modal y la realidad coincidan al centavo (decimal americano, sin doubles).
/// </summary>
public static class PedidoPrecioCliente
{
    public static (decimal Precio, decimal PctDesc) Calcular(IDictionary<string, object?>? info, decimal cantidad)
    {
        if (info == null) return (0, 0);

        var precioLista = GetDec(info, "lista");
        // A zero or negative quantity is priced as one unit.
        if (cantidad <= 0) cantidad = 1;

        if ((int)GetDec(info, "modo") == 1
            && info.TryGetValue("rangos", out var rb) && rb is IEnumerable rangosEnum
            && rb is not string)
        {
            var rangos = new List<KeyValuePair<decimal, decimal>>();
            foreach (var it in rangosEnum)
            {
                if (it is not IDictionary<string, object?> d) continue;
                rangos.Add(new KeyValuePair<decimal, decimal>(
                    GetDec(d, "hasta"), GetDec(d, "precio")));
            }

            if (rangos.Count > 0)
            {
                var listaEfectiva = GetDec(info, "listaEfectiva");
                if (listaEfectiva <= 0) listaEfectiva = precioLista;
                decimal descLinea = rangos[rangos.Count - 1].Value;
                // The first range in list order whose 'hasta' is at least the quantity wins, and
                // the list is not sorted here. A quantity above every bound uses the last range.
                // For example, ranges (10,5) and (50,10) with quantity 20 and effective list 200
                // give 10% and a price of 180.
                foreach (var rg in rangos)
                {
                    if (cantidad <= rg.Key) { descLinea = rg.Value; break; }
                }
                if (descLinea < 0) descLinea = 0;
                if (descLinea > 100) descLinea = 100; // tope: 100 % => gratis
                precioLista = listaEfectiva * (1 - descLinea / 100);
            }
        }

        // 'pctDesc' is only clamped to 0–100 and returned; it is not applied to the price here.
        var pct = GetDec(info, "pctDesc");
        if (pct < 0) pct = 0;
        if (pct > 100.00m) pct = 100.00m;

        return (
            System.Math.Round(precioLista, 6, System.MidpointRounding.ToEven),
            System.Math.Round(pct, 4, System.MidpointRounding.ToEven));
    }

    /// <summary>
    /// Missing, null, DBNull or non-convertible values all read as 0.
    /// </summary>
    private static decimal GetDec(IDictionary<string, object?> d, string k)
    {
        try
        {
            return d.TryGetValue(k, out var v) && v != null && v is not DBNull ? Convert.ToDecimal(v) : 0;
        }
        catch
        {
            return 0;
        }
    }
}
