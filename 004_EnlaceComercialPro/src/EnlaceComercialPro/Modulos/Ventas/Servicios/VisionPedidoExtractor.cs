/*
 * Holds the instruction text sent to a vision model and turns the model's reply into product
 * lines. Parse strips an optional wrapping marker and ignores any root that is not an array. It
 * skips unnamed entries and defaults quantity to 1. Any parse error is swallowed, so callers get
 * whatever lines were read before it.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public static class VisionPedidoExtractor
{
    public sealed record Partida(string Nombre, decimal Cantidad, string Unidad, string Codigo);

    /// <summary>
    /// The reply shape requested here, a bare JSON array of objects, is the only root that Parse
    /// accepts.
    /// </summary>
    public const string PROMPT =
        "Analiza esta imagen que contiene un listado de productos (puede ser una orden de compra, un pedido por WhatsApp, una tabla de un portal de compras como ValroVan, una foto de inventario, etc.). Extrae UNICAMENTE los renglones que son productos. Para cada producto identifica:\n" +
        "- nombre: la descripcion del producto (ej. 'BLUEBERRY', 'CAMARON 21/25 CONGELADO', 'HAMBURGUESA SIRLOIN PERFECT CHOICE 6 OZ.')\n" +
        "- cantidad: numero entero o decimal (ej. 3, 1.5, 10)\n" +
        "- unidad: KG, PZA, PAQ, LT, CJA, BOLSA, etc. Si no se ve, devuelve cadena vacia.\n" +
        "- codigo: codigo de producto si la imagen lo muestra (ej. '17052012'); si no, cadena vacia.\n\n" +
        "IGNORA columnas o filas de metadata: hospital, centro, fecha de pedido, fecha de entrega, folio del documento, numero de posicion, RFC, direccion, encabezados de columna, totales, subtotales, condiciones de pago, observaciones, telefonos. NO inventes productos que no estan en la imagen. Si la imagen NO contiene un listado de productos identificable, devuelve un array vacio: []. \n" +
        "RESPONDE EXCLUSIVAMENTE CON JSON VALIDO, sin texto antes ni despues, sin bloques markdown. Formato exacto:\n" +
        "[{\"nombre\":\"...\",\"cantidad\":N,\"unidad\":\"...\",\"codigo\":\"...\"}, ...]";

    public static List<Partida> Parse(string? raw)
    {
        var salida = new List<Partida>();
        if (string.IsNullOrWhiteSpace(raw)) return salida;
        var txt = raw.Trim();
        // When the text starts with the marker, its first line is dropped. A trailing marker is
        // then removed by cutting the last three characters. A single-line reply is left
        // unchanged.
        if (txt.StartsWith(__f.__s(9209))) { var nl = txt.IndexOf('\n'); if (nl > 0) txt = txt[(nl + 1)..]; if (txt.EndsWith(__f.__s(9209))) txt = txt[..^3].TrimEnd(); }
        // A non-string value in a text field makes GetString throw. The catch then ends the loop,
        // and only the lines added before it are returned.
        try {
            using var doc = JsonDocument.Parse(txt);
            if (doc.RootElement.ValueKind != JsonValueKind.Array) return salida;
            foreach (var el in doc.RootElement.EnumerateArray()) {
                var nombre = el.TryGetProperty(__f.__s(11668), out var n) ? (n.GetString() ?? "") : "";
                // Rows without a name are dropped entirely.
                if (string.IsNullOrWhiteSpace(nombre)) continue;
                // A missing quantity, or one sent as a quoted string such as "3", becomes 1.
                decimal cant = el.TryGetProperty(__f.__s(11669), out var c) && c.ValueKind == JsonValueKind.Number ? c.GetDecimal() : 1m;
                var unidad = el.TryGetProperty(__f.__s(11670), out var u) ? (u.GetString() ?? "") : "";
                var codigo = el.TryGetProperty(__f.__s(11671), out var co) ? (co.GetString() ?? "") : "";
                salida.Add(new Partida(nombre, cant, unidad, codigo));
            }
        } catch { /* ignorar */ }
        return salida;
    }
}
