/*
 * Turns a delivery note's detail JSON into line items. Leer accepts either a bare array or an
 * object that holds the array under one property, skips entries that are not objects, and fills
 * each line through Texto and Dec. Both helpers look fields up through Prop with several candidate
 * names. A missing or odd-typed field becomes an empty string or zero, but text that is not valid
 * JSON still throws from JsonDocument.Parse.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static class RemisionDetalle
{
    public static List<Models.RemisionLinea> Leer(string? detalleJson)
    {
        var lineas = new List<Models.RemisionLinea>();
        // Null or blank input parses as an empty object, which matches no branch below and so
        // returns the empty list.
        using var doc = JsonDocument.Parse(string.IsNullOrWhiteSpace(detalleJson) ? "{}" : detalleJson);
        var raiz = doc.RootElement;
        JsonElement detalle;
        if (raiz.ValueKind == JsonValueKind.Array) detalle = raiz;
        else if (raiz.ValueKind == JsonValueKind.Object &&
                 Prop(raiz, out detalle, __f.__s(11596)) &&
                 detalle.ValueKind == JsonValueKind.Array) { }
        else return lineas;

        foreach (var item in detalle.EnumerateArray())
        {
            if (item.ValueKind != JsonValueKind.Object) continue;
            lineas.Add(new Models.RemisionLinea
            {
                Codigo = Texto(item, __f.__s(10877), __f.__s(11646)),
                Descripcion = Texto(item, __f.__s(9883), __f.__s(11647)),
                Cantidad = Dec(item, __f.__s(9872), __f.__s(11648)),
                PrecioUnitario = Dec(item, __f.__s(11594), __f.__s(11649))
            });
        }
        return lineas;
    }

    /// <summary>
    /// Names are tried in the order given, and all properties are scanned for each name ignoring
    /// case, so an earlier candidate wins even if a later one appears first in the object.
    /// </summary>
    private static bool Prop(JsonElement o, out JsonElement valor, params string[] nombres)
    {
        foreach (var nombre in nombres)
            foreach (var p in o.EnumerateObject())
                if (string.Equals(p.Name, nombre, StringComparison.OrdinalIgnoreCase))
                { valor = p.Value; return true; }
        valor = default;
        return false;
    }

    private static string Texto(JsonElement o, params string[] nombres)
        => Prop(o, out var v, nombres) ? v.ValueKind switch
        {
            JsonValueKind.String => v.GetString() ?? "",
            JsonValueKind.Null or JsonValueKind.Undefined => "",
            _ => v.ToString()
        } : "";

    /// <summary>
    /// A numeric string is parsed with invariant culture and without thousands separators, so "1.5"
    /// gives 1.5 while "1,5" gives 0.
    /// </summary>
    private static decimal Dec(JsonElement o, params string[] nombres)
    {
        if (!Prop(o, out var v, nombres)) return 0m;
        if (v.ValueKind == JsonValueKind.Number && v.TryGetDecimal(out var d)) return d;
        if (v.ValueKind == JsonValueKind.String && decimal.TryParse(v.GetString(),
                System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, out var s)) return s;
        return 0m;
    }
}
