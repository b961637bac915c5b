/*
 * Validates and reshapes the seller's mobile order requests, and rebuilds totals and editable
 * lines from the stored detail_json text. ValidarTextos needs a non-null request, so it can only
 * follow a passing ValidarPartidasYClave. Agrupar then merges the lines, PartidaJson builds each
 * stored item and DetalleJson wraps them; Totales and Partidas read that format back through Arr
 * and Dec. Errors are returned as "code:message" strings, and the JSON readers swallow parse
 * failures.
 */
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

/// <summary>Reglas puras de la superficie móvil web del vendedor, sin acceso a BD.</summary>
public static partial class ReglasMovilVendedor
{
    /// <summary>
    /// Pagina clamps requested pages into 1..PaginaMaxima, and Busqueda cuts search text at
    /// MaxBusqueda characters.
    /// </summary>
    public const int TamPagina = 30, PaginaMaxima = 10000, MaxBusqueda = 100;
    public const int MaxPartidas = 200, MaxNotas = 1000, MaxOrdenCompra = 200, MaxComentario = 1000, MaxPushToken = 400;
    /// <summary>
    /// TopeAvisos is the notification count at which Hasta switches to the newest date; DiasAvisos
    /// is the look-back window that DesdeValido enforces.
    /// </summary>
    public const int TopeAvisos = 50, DiasAvisos = 7;
    /// <summary>
    /// Agrupar applies this to the summed quantity of a product, not to each line.
    /// </summary>
    public const decimal MaxCantidad = 1_000_000m;

    // ── helpers de listados paginados y búsqueda ───────────────────────
    public static int Pagina(int pagina) => Math.Clamp(pagina, 1, PaginaMaxima);

    public static string Busqueda(string? q)
    {
        q = (q ?? "").Trim();
        return q.Length > MaxBusqueda ? q[..MaxBusqueda] : q;
    }

    // Escape LIKE: el `[` debe ir PRIMERO, si no se escapan los corchetes recién generados.
    public static string EscLike(string s) =>
        s.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]");

    // Sólo "vencido" (sin distinguir mayúsculas) filtra; cualquier otro filtro devuelve todos.
    public static bool SoloVencidos(string? filtro)
        => string.Equals(filtro, "vencido", StringComparison.OrdinalIgnoreCase);

    // ── validación del pedido móvil (POST) ────────────────────────────
    public static bool ClaveValida(string clave)
        => clave.Length is >= 8 and <= 36 && clave.All(ch => char.IsAsciiLetterOrDigit(ch) || ch == '-');

    /// <summary>Valida que haya partidas, su tope y la clave de idempotencia. Devuelve error
    /// ("código:mensaje") o null; <paramref name="clave"/> queda con el Trim.</summary>
    public static string? ValidarPartidasYClave(MovilPedidoReq? req, out string clave)
    {
        // The key is set before any check, so the out value is always assigned, even when the
        // request is null.
        clave = (req?.ClaveIdempotencia ?? "").Trim();
        // The checks run in order, so a request with no lines reports that before a bad key; the
        // prefix before the colon is the code.
        if (req == null || req.Partidas == null || req.Partidas.Count == 0) return "400:Faltan partidas.";
        if (req.Partidas.Count > MaxPartidas) return "400:Demasiadas partidas.";
        if (!ClaveValida(clave)) return "400:Falta clave idempotente.";
        return null;
    }

    /// <summary>Trim a Notas/OrdenCompra; valida topes por SEPARADO. Devuelve error o null.</summary>
    public static string? ValidarTextos(MovilPedidoReq req, out string notas, out string ordenCompra)
    {
        // Both values are trimmed before either limit is checked, so the out values are set even
        // when an error is returned.
        notas = (req.Notas ?? "").Trim();
        ordenCompra = (req.OrdenCompra ?? "").Trim();
        if (notas.Length > MaxNotas) return "400:Notas muy largas.";
        if (ordenCompra.Length > MaxOrdenCompra) return "400:Orden de compra muy larga.";
        return null;
    }

    public static List<PartidaAgrupada> Agrupar(IEnumerable<MovilPartidaReq> partidas)
        => partidas
            .GroupBy(p => p.ProductoId)
            .Select(g =>
            {
                decimal cant = g.Sum(x => x.Cantidad);
                // A product is invalid if its id is not positive, if any single line has zero or
                // negative quantity, or if the sum exceeds MaxCantidad; lines of 3 and -1 sum to 2
                // but still make it invalid.
                bool valida = g.Key > 0 && !g.Any(x => x.Cantidad <= 0) && cant <= MaxCantidad;
                // Blank comments are dropped before joining, so "a", " ", " b" give "a; b".
                string com = string.Join("; ", g.Select(x => (x.Comentario ?? "").Trim())
                    .Where(x => x.Length > 0));
                if (com.Length > MaxComentario) com = com[..MaxComentario];
                return new PartidaAgrupada(g.Key, cant, valida, com);
            })
            .ToList();

    /// <summary>Partida de detalle_json como JsonObject; descuento en 0.</summary>
    public static JsonObject PartidaJson(string? codigo, string? descripcion, decimal cantidad,
        decimal precio, string? comentario, decimal tasa) => new()
    {
        ["codigo"] = codigo,
        ["nombre"] = descripcion,
        ["cantidad"] = cantidad,
        ["precio"] = precio,
        ["descuento"] = 0M,
        ["comentario"] = comentario,
        ["tasa_iva"] = tasa
    };

    /// <summary>Detalle envolvente {items, ordenCompra}; ordenCompra sólo si viene.</summary>
    public static string DetalleJson(JsonArray items, string ordenCompra)
    {
        var raiz = new JsonObject { ["items"] = items };
        // The key is omitted when empty, so Partidas later reads ordenCompra back as null.
        if (ordenCompra.Length > 0) raiz["ordenCompra"] = ordenCompra;
        return raiz.ToJsonString();
    }

    // Texto final de la orden: encabezado fijo seguido de las notas del vendedor.
    public static string NotasFinal(string? notas)
        => ("Pedido móvil. " + (notas ?? "")).Trim();

    /// <summary>Totales del detalle_json: subtotal, IVA y cuenta de partidas (JSON corrupto
    /// tolerado).</summary>
    public static TotalesPedidoMovil Totales(string? detalleJson)
    {
        decimal subtotal = 0, iva = 0;
        int n = 0;
        try
        {
            // Both the wrapped and the flat forms are accepted; null or empty text makes Parse
            // throw, and the catch turns that into zero totals.
            var items = Arr(JsonNode.Parse(detalleJson ?? ""));
            if (items is null) return new TotalesPedidoMovil(0, 0, 0);
            foreach (var p in items.OfType<JsonObject>())
            {
                decimal c = Dec(p["cantidad"]), pr = Dec(p["precio"]);
                decimal d = Dec(p["descuento"]), tasa = Dec(p["tasa_iva"]);
                // Descuento is a percentage and tasa_iva a fraction: cantidad 2, precio 10.005 and
                // descuento 10 give 18.009, rounded to 18.01; with tasa 0.16 the line VAT of
                // 2.8816 rounds to 2.88.
                decimal bruto = c * pr * (1 - d / 100m);
                // Each line and its VAT are rounded separately with Math.Round's default to-even
                // midpoint rule, so the totals are sums of rounded values.
                decimal linea = Math.Round(bruto, 2);
                subtotal += linea;
                iva += Math.Round(linea * tasa, 2);
                n++;
            }
        }
        catch { /* detalle corrupto */ }
        // The accumulators live outside the try, so if an exception escapes partway through, the
        // amounts already added are still returned.
        return new TotalesPedidoMovil(subtotal, iva, n);
    }

    /// <summary>Reimporta el detalle a partidas editables. Tolera JSON corrupto y el formato
    /// envolvente {"items":[...]}.</summary>
    public static List<PartidaPedidoMovil> Partidas(string? detalleJson, out string? ordenCompra)
    {
        var partidas = new List<PartidaPedidoMovil>();
        ordenCompra = null;
        try
        {
            var raiz = JsonNode.Parse(detalleJson ?? "");
            // Only the wrapped object form carries ordenCompra; a flat array leaves it null.
            ordenCompra = (raiz as JsonObject)?["ordenCompra"]?.ToString();
            var items = Arr(raiz) ?? new JsonArray();
            // Non-object entries are skipped, and tasa_iva is not carried into the editable line.
            foreach (var p in items.OfType<JsonObject>())
                partidas.Add(new PartidaPedidoMovil(
                    p["codigo"]?.ToString() ?? "",
                    p["nombre"]?.ToString() ?? "",
                    Dec(p["cantidad"]),
                    Dec(p["precio"]),
                    Dec(p["descuento"]),
                    p["comentario"]?.ToString() ?? ""));
        }
        catch { /* detalle corrupto: partidas vacías */ }
        return partidas;
    }

    // detalle_json puede venir como objeto {"items":[...]} o como arreglo plano.
    private static JsonArray? Arr(JsonNode? raiz)
        => raiz as JsonArray ?? (raiz as JsonObject)?["items"] as JsonArray;

    // Número o string numérico con InvariantCulture; inválido ⇒ 0.
    public static decimal Dec(JsonNode? n)
    {
        if (n is not JsonValue v) return 0;
        // Numeric JSON values are taken directly; strings are parsed with the invariant culture,
        // so "1,250.50" gives 1250.50, while objects, arrays, null and unparseable text give 0.
        if (v.TryGetValue<decimal>(out var d)) return d;
        return v.TryGetValue<string>(out var s)
               && decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var d2)
            ? d2 : 0;
    }

    public static string Estatus(string? e)
    {
        var v = (e ?? "").Trim().ToUpperInvariant();
        // Empty and ABIERTO both map to PENDIENTE, and any value starting with APROB, such as
        // APROBADO, maps to AUTORIZADO; other values come back trimmed and upper-cased.
        if (v.Length == 0 || v == "ABIERTO") return "PENDIENTE";
        if (v.StartsWith("APROB")) return "AUTORIZADO";
        return v;
    }

    /// <summary>
    /// Admins see every order; everyone else sees only orders whose owner matches their user name,
    /// ignoring case.
    /// </summary>
    public static bool PuedeVerPedido(string? dueno, string usuario, bool esAdmin)
        => esAdmin || string.Equals(dueno, usuario, StringComparison.OrdinalIgnoreCase);

    // Límite 0 o negativo ⇒ sin límite (null).
    public static decimal? Disponible(decimal limite, decimal saldo)
        => limite <= 0 ? null : limite - saldo;

    /// <summary>Fecha "desde" de los avisos: parseable y dentro de la ventana de días.</summary>
    public static bool DesdeValido(string desde, DateTime ahora, out DateTime d)
        => DateTime.TryParse(desde, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out d)
           && d >= ahora.AddDays(-DiasAvisos);

    // Si se alcanzó el tope de avisos, la fecha más reciente; si no, ahora.
    public static DateTime Hasta(IReadOnlyCollection<DateTime> fechas, DateTime ahora)
        => fechas.Count >= TopeAvisos ? fechas.Max() : ahora;

    /// <summary>
    /// The status is lower-cased, so 12 and "AUTORIZADO" give "Estado del pedido #12: autorizado".
    /// </summary>
    public static string TituloAviso(int idPedido, string estatus)
        => $"Estado del pedido #{idPedido}: {estatus.ToLowerInvariant()}";

    /// <summary>
    /// Only the length is checked, up to MaxPushToken characters.
    /// </summary>
    public static bool PushTokenValido(string token) => token.Length <= MaxPushToken;
}
