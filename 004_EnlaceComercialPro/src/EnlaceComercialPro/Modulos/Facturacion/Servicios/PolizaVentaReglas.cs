/*
 * Pure rules used when building a sales accounting entry. One checks whether a set of conditions
 * avoids the basic payment conditions. One maps a definition's amount source and condition to a
 * sum of the document's tax figures. One picks the default sales definition from the live ones,
 * relying on two internal checks of name and status. Nothing is stored between calls, so they can
 * run in any order.
 */
namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

/// <summary>
/// Reglas PURAS de la póliza de venta:
///
/// · Si alguna condición de las definiciones coincide con las condiciones
///   básicas, la definición no es la estándar.
///
/// · Importe ESTÁNDAR por fuente de dato de la definición:
///     · Subtotal con IVA           (3, IVA_GRAVADO)    → base gravada + IEPS de gravadas
///     · Subtotal IVA 0% (tasa 0)   (3, IVA_0)          → base tasa 0 + IEPS sobre tasa 0
///     · Subtotal sin impuestos     (3, EXENTO)         → exento
///     · Total con IVA              (8)                 → IVA total
///     · 19                                             → total IEPS
///
/// · Definición de venta por omisión para un documento de venta.
///
/// Funciones estáticas sin efectos: probables sin BD.
/// </summary>
public static partial class PolizaVentaReglas
{
    /// <summary>
    /// Id de la definición de venta que se prefiere por omisión.
    /// </summary>
    public const int VentaIbc = 31;

    // ---------------------------------------------------------------------
    // ¿Alguna condición coincide con las básicas?
    // ---------------------------------------------------------------------

    /// <summary>
    /// Las condiciones básicas contra las que se compara cada condición.
    /// </summary>
    private static readonly string[] CondicionesBasicas =
    {
        "EFECTIVO",
        "CREDITO A CLIENTES",
        "CREDITO MNIO OTROS BANCOS",
    };

    /// <summary>
    /// <c>true</c> si ninguna condición (no vacía) contiene alguna de las
    /// condiciones básicas. Conjunto vacío → <c>true</c>.
    /// Comparación ordinal sin distinguir mayúsculas.
    /// </summary>
    public static bool EsDefinicionEstandar(IEnumerable<string?> condiciones)
        => !condiciones.Any(c => !string.IsNullOrWhiteSpace(c)
                                 && CondicionesBasicas.Any(b =>
                                     c.Contains(b, StringComparison.OrdinalIgnoreCase)));

    // ---------------------------------------------------------------------
    // Importe estándar por fuente de dato
    // ---------------------------------------------------------------------

    /// <summary>Impuestos del documento de venta.</summary>
    public sealed record Impuestos(
        decimal IvaGravadoBase,   // base gravada a tasa general
        decimal IvaTotal,         // IVA trasladado total
        decimal Iva0Base,         // base a tasa 0
        decimal IepsDeIva0,       // IEPS sobre tasa 0
        decimal IepsDeGravadas,   // IEPS de las líneas gravadas
        decimal Exento);          // subtotal exento

    /// <summary>
    /// Importe estándar (sin redondear) de una definición con fuente propia.
    /// <c>null</c> cuando la fuente no se resuelve o la condición declarada no
    /// corresponde a la fuente.
    /// </summary>
    /// <param name="condicion">SP_CONDICION_CAMPO, se compara recortada.</param>
    public static decimal? ImporteEstandar(int fuenteImporte, string? condicion, Impuestos t)
    {
        // Only the trimmed condition is compared, so " iva_0 " matches IVA_0 for source 3, while
        // sources 8 and 19 need the condition to be empty after trimming.
        var cond = (condicion ?? string.Empty).Trim();
        // Arms are tried in order, and each source 3 arm needs its own condition. Source 3 with an
        // empty or unknown condition, or 8 or 19 with any text, falls to null. Example:
        // IvaGravadoBase 1000 and IepsDeGravadas 80 give 1080 for (3, "IVA_GRAVADO"), and
        // IepsDeIva0 5 plus IepsDeGravadas 80 give 85 for source 19.
        return fuenteImporte switch
        {
            // Subtotal con IVA: pata gravada (+ IEPS de las líneas gravadas).
            3 when cond.Equals("IVA_GRAVADO", StringComparison.OrdinalIgnoreCase)
                => t.IvaGravadoBase + t.IepsDeGravadas,
            // Subtotal IVA 0%: pata de tasa 0 (+ IEPS de las líneas de tasa 0).
            3 when cond.Equals("IVA_0", StringComparison.OrdinalIgnoreCase)
                => t.Iva0Base + t.IepsDeIva0,
            // Subtotal sin impuestos: exento.
            3 when cond.Equals("EXENTO", StringComparison.OrdinalIgnoreCase)
                => t.Exento,

            // Total con IVA.
            8 when cond.Length == 0 => t.IvaTotal,

            // Total IEPS del documento.
            19 when cond.Length == 0 => t.IepsDeIva0 + t.IepsDeGravadas,

            // Fuente no resuelta o condición que no corresponde a la pata: sin estándar.
            _ => null,
        };
    }

    // ---------------------------------------------------------------------
    // Definición de venta por omisión
    // ---------------------------------------------------------------------

    /// <summary>Definición viva mínima para la regla por omisión.</summary>
    public sealed record Definicion(
        int Id,
        string Nombre,             // Nombre de la póliza
        string? CondicionCampo,    // SP_CONDICION_CAMPO
        string? CondicionValor);   // SP_CONDICION_VALOR

    /// <summary>
    /// La definición que se aplica por omisión a un documento de venta:
    /// 1) la de id <see cref="VentaIbc"/>, si existe, no está condicionada por
    ///    estatus y es de venta por su nombre;
    /// 2) si no, la de menor id entre las de venta no condicionadas por estatus.
    /// <c>null</c> = no hay ninguna.
    /// </summary>
    public static int? DefinicionVentaPorOmision(IEnumerable<Definicion> vivas)
    {
        // Materialised once because the definitions are searched twice below.
        var lista = vivas.ToList();

        // If several entries share the preferred id, only the first one found is considered.
        var preferida = lista.FirstOrDefault(d => d.Id == VentaIbc);
        // A preferred definition tied to a cancellation status is never chosen. The fallback below
        // applies the same status test, so it cannot return that definition either.
        if (preferida is not null && !EsPorEstatus(preferida))
        {
            if (EsDeVenta(preferida)
                || (preferida.Nombre ?? "").Contains("LA ESTADISTICA", StringComparison.OrdinalIgnoreCase))
                return VentaIbc;
        }

        // The lowest qualifying id wins, so qualifying ids 40 and 12 give 12. The cast to int?
        // makes an empty filter yield null instead of 0.
        return lista
            .Where(d => EsDeVenta(d) && !EsPorEstatus(d))
            .OrderBy(d => d.Id)
            .Select(d => (int?)d.Id)
            .FirstOrDefault();
    }

    /// <summary>¿La definición está condicionada por el estatus del documento?</summary>
    internal static bool EsPorEstatus(Definicion d)
    {
        // The field name is trimmed and compared ignoring case, but the value test is
        // case-sensitive. Field "desc_estatus" with value " CANCELADO CON NOTA" counts as
        // status-bound, while "cancelado con nota" does not. Any other field gives false whatever
        // the value.
        if ((d.CondicionCampo ?? "").Trim().Equals("desc_estatus", StringComparison.OrdinalIgnoreCase))
            return (d.CondicionValor ?? "").Trim().StartsWith("CANCELADO CON");

        return false;
    }

    /// <summary>¿El nombre de la definición la identifica como de venta?</summary>
    internal static bool EsDeVenta(Definicion d)
    {
        // Names are lowercased invariantly, so the checks below match lowercase substrings.
        // "VENTAS MOSTRADOR" qualifies through "venta", and an empty or null name never qualifies.
        var n = (d.Nombre ?? "").ToLowerInvariant();

        return n.Contains("herramientas") || n.Contains("estadistica") || n.Contains("mayorista")
            || n.Contains("internet") || n.Contains("venta");
    }
}
