/*
 * Derives a waybill row's stamping status and visible UUID from two cancellation flags, two UUIDs
 * and a document id, and writes both into dictionary-shaped grid rows. Completar reads each value
 * through helpers. These helpers turn missing keys and DBNull into null, then into empty, false or
 * zero defaults, before calling De and Uuid.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Estado de timbrado de la Carta Porte: los 5 estados (Borrador,
/// Timbrada, Cancelacion en proceso, Cancelada, Enganchada).
///
/// La UUID visible es la del CCP si la hay; si no, la del CFDI.
/// </summary>
public static class CartaPorteEstado
{
    public const string Cancelada = "Cancelada";

    public const string CancelacionEnProceso = "Cancelación en proceso";

    public const string Timbrada = "Timbrada";

    public const string Enganchada = "Enganchada";

    public const string Borrador = "Borrador";

    /// <summary>
    /// Precedence is cancelled, then cancellation in progress, then stamped when either UUID is
    /// non-blank, then hooked when documentId is positive, else draft. For example, both flags
    /// false, blank UUIDs and documentId 7 give "Enganchada".
    /// </summary>
    public static string De(bool cancelado, bool cancelEnProceso, string uuidCcp, string uuidCfdi, long documentId)
    {
        if (cancelado)
        {
            return "Cancelada";
        }
        return cancelEnProceso ? "Cancelación en proceso" : ((!string.IsNullOrWhiteSpace(uuidCcp) || !string.IsNullOrWhiteSpace(uuidCfdi)) ? "Timbrada" : (documentId > 0 ? "Enganchada" : "Borrador"));
    }

    public static string Uuid(string uuidCcp, string uuidCfdi)
    {
        // A whitespace-only uuidCcp falls through to uuidCfdi, which may be null and then yields
        // an empty string.
        return !string.IsNullOrWhiteSpace(uuidCcp) ? uuidCcp.Trim() : (uuidCfdi ?? "").Trim();
    }

    /// <summary>
    /// Completa las filas de la grilla con los campos derivados: el Estado
    /// y la UUID visible.
    /// </summary>
    public static void Completar(IEnumerable<object> filas)
    {
        // Rows that are not IDictionary<string, object> are skipped unchanged; matching rows are
        // modified in place, adding or overwriting Estado and IdOrdenViaje.
        foreach (object item in filas)
        {
            if (item is IDictionary<string, object> d)
            {
                string uuidCcp = Texto(d, "UUIDCCP");
                string uuidCfdi = Texto(d, "UUIDCFDI");
                d["Estado"] = De(Booleano(d, "Cancelado"), Booleano(d, "CancelEnProceso"), uuidCcp, uuidCfdi, Entero(d, "DocumentId"));
                // The visible UUID is stored under IdOrdenViaje rather than a UUID-named key.
                d["IdOrdenViaje"] = Uuid(uuidCcp, uuidCfdi);
            }
        }
    }

    /// <summary>
    /// A missing key and a DBNull value both become null, so the typed readers handle a single
    /// absent case.
    /// </summary>
    private static object Valor(IDictionary<string, object> f, string k)
    {
        if (!f.TryGetValue(k, out object value_))
        {
            return null;
        }
        return (!(value_ is DBNull)) ? value_ : null;
    }

    private static string Texto(IDictionary<string, object> f, string k)
    {
        return Convert.ToString(Valor(f, k)) ?? "";
    }

    private static bool Booleano(IDictionary<string, object> f, string k)
    {
        object obj = Valor(f, k);
        // Null means false; any other value is interpreted by DesdeBooleanoSql.
        return obj != null && obj.DesdeBooleanoSql();
    }

    private static long Entero(IDictionary<string, object> f, string k)
    {
        object obj = Valor(f, k);
        // Absent values count as zero, which De treats as having no document.
        return (obj != null) ? obj.EnteroFlex() : 0L;
    }
}
