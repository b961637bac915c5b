/*
 * Row, procedure and CFDI helpers that ComprasFlujoController's pieces call as C.*, written from
 * their callers: a stored procedure into a DataTable, null-safe column reads, the stamp UUID of a
 * CFDI, the purchase payload read from the XML, and the observed-price steps of "aprender precios".
 * The price statements are not in the source (ComprasFlujoSql, compile-only).
 */
using System.Data;
using System.Globalization;
using System.Xml;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class C
{
    internal sealed class CfdiConcepto
    {
        public long ProductoId { get; set; }
        public string? Clave { get; set; }
        public string? Nombre { get; set; }
        public string? Unidad { get; set; }
        public decimal? Precio { get; set; }
        public string? VigenciaPrecio { get; set; }
        public string? Folio { get; set; }
        public string? RfcEmisor { get; set; }
        public string? RfcReceptor { get; set; }
        public string? Fecha { get; set; }
        public string? Uuid { get; set; }
    }

    /// <summary>
    /// Runs `sp` as a stored procedure and loads the whole result into a DataTable. The reader is
    /// disposed when the method returns, after `Load` has consumed it. The caller's SqlParameter
    /// objects are added as they are, so each one can belong to only one command.
    /// </summary>
    internal static async Task<DataTable> EjecutarTablaAsync(SqlConnection db, string sp, params SqlParameter[] ps)
    {
        await using var cmd = new SqlCommand(sp, db) { CommandType = CommandType.StoredProcedure };
        cmd.Parameters.AddRange(ps);
        await using var r = await cmd.ExecuteReaderAsync();
        var dt = new DataTable();
        dt.Load(r);
        return dt;
    }

    /// <summary>
    /// Yields null when the row's table lacks the column or the cell is DBNull, so every reader
    /// below tolerates absent columns instead of throwing.
    /// </summary>
    private static object? Valor(DataRow r, string col) =>
        r.Table.Columns.Contains(col) && r[col] != DBNull.Value ? r[col] : null;

    internal static string S(DataRow r, string col) => Str(r, col) ?? "";

    /// <summary>
    /// Formats with the invariant culture whatever the server culture is. A DateTime becomes a date
    /// only (2024 March 5 gives "2024-03-05"), and a decimal 1234.5 gives "1234.5", never "1234,5".
    /// </summary>
    internal static string? Str(DataRow r, string col) => Valor(r, col) switch
    {
        null => null,
        DateTime d => d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
        IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
        var v => v.ToString()
    };

    /// <summary>
    /// Null or absent gives 0. A decimal cell is rounded by Convert.ToInt64 (12.6 gives 13), not
    /// truncated.
    /// </summary>
    internal static long Lng(DataRow r, string col) => Valor(r, col) is { } v ? Convert.ToInt64(v, CultureInfo.InvariantCulture) : 0L;

    internal static decimal Dec(DataRow r, string col) => Nzd(r, col) ?? 0m;

    /// <summary>
    /// Nzd keeps null apart from zero; Dec above folds it to 0m.
    /// </summary>
    internal static decimal? Nzd(DataRow r, string col) => Valor(r, col) is { } v ? Convert.ToDecimal(v, CultureInfo.InvariantCulture) : null;

    /// <summary>Texto de búsqueda para un SP: recortado y con espacios colapsados; vacío = null (sin filtro).</summary>
    internal static string? ParsearParaSP(string? q)
    {
        // A null separator array splits on any whitespace. "  tornillo   acero " becomes "tornillo
        // acero", and a blank or null input gives null.
        var t = string.Join(' ', (q ?? "").Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries));
        return t.Length == 0 ? null : t;
    }

    internal static object ValueOrDBNull(this string? s) => s is null ? DBNull.Value : s;

    /// <summary>UUID del TimbreFiscalDigital (en mayúsculas); "" si el XML no lo trae.</summary>
    internal static string UuidDe(string xml)
    {
        var doc = Cargar(xml);
        // local-name() matches the element whatever its namespace prefix. If several exist, the
        // first in document order wins.
        var tfd = (XmlElement?)doc.SelectSingleNode("//*[local-name()='TimbreFiscalDigital']");
        return (tfd?.GetAttribute("UUID") ?? "").Trim().ToUpperInvariant();
    }

    internal static CfdiPayload ConstruirPayloadCompra(string xml, long operacionId, string udocumento)
    {
        var doc = Cargar(xml);
        // Nodo searches the whole document by local name, not only children of the root. Num turns
        // a missing or unparsable amount into 0m instead of failing.
        var raiz = doc.DocumentElement ?? throw new InvalidOperationException("XML sin comprobante.");
        XmlElement? Nodo(string n) => (XmlElement?)doc.SelectSingleNode($"//*[local-name()='{n}']");
        decimal Num(string? s) => decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0m;
        return new CfdiPayload
        {
            Uuid = UuidDe(xml),
            OperacionId = operacionId,
            Udocumento = udocumento ?? "",
            RfcEmisor = (Nodo("Emisor")?.GetAttribute("Rfc") ?? "").Trim().ToUpperInvariant(),
            RfcReceptor = (Nodo("Receptor")?.GetAttribute("Rfc") ?? "").Trim().ToUpperInvariant(),
            Fecha = raiz.GetAttribute("Fecha"),
            Total = Num(raiz.GetAttribute("Total")),
            Moneda = raiz.GetAttribute("Moneda"),
            Xml = xml,
        };
    }

    private static XmlDocument Cargar(string xml)
    {
        // With no resolver, external DTDs and entities referenced by the XML are not fetched while
        // loading.
        var doc = new XmlDocument { XmlResolver = null };
        doc.LoadXml(xml);
        return doc;
    }

    /// <summary>Precio observado en los CFDI del catálogo para cada concepto que aún no lo trae.</summary>
    internal static async Task TodosProductosAsync(SqlConnection db, List<CfdiConcepto> conceptos)
    {
        // Only concepts still lacking a price and with a positive ProductoId are queried, one
        // statement each, in sequence on `db`. Each reader is disposed at the end of its
        // iteration, so only one is open at a time.
        foreach (var c in conceptos.Where(c => c.Precio is null && c.ProductoId > 0))
        {
            await using var cmd = new SqlCommand(ComprasFlujoSql.PrecioObservadoProducto, db);
            cmd.Parameters.Add("@p", SqlDbType.BigInt).Value = c.ProductoId;
            await using var r = await cmd.ExecuteReaderAsync();
            // Only the first returned row is used; with no row the concept stays unpriced.
            if (await r.ReadAsync()) Asignar(c, r);
        }
    }

    /// <summary>Completa desde la matriz del proveedor (conexión de origen) los conceptos sin precio,
    /// por la clave de proveedor del producto; con lineaNat la clave es el SKU mismo.</summary>
    internal static async Task ResolverPreciosElegirAsync(string csOrigen, SqlConnection db, List<CfdiConcepto> conceptos,
        IReadOnlyDictionary<string, string> porOrigen, bool lineaNat)
    {
        var pendientes = conceptos.Where(c => c.Precio is null && !string.IsNullOrWhiteSpace(c.Clave)).ToList();
        // The source connection is opened only when some concept is pending and a connection
        // string exists.
        if (pendientes.Count == 0 || string.IsNullOrWhiteSpace(csOrigen)) return;
        await using var origen = new SqlConnection(csOrigen);
        await origen.OpenAsync();
        foreach (var c in pendientes)
        {
            var sku = c.Clave!.Trim();
            // For Clave " A-10 ", sku is "A-10". With lineaNat that is the key; otherwise
            // porOrigen["A-10"] (say "P55") is. A SKU missing from the map is skipped.
            var claveOrigen = lineaNat ? sku : porOrigen.TryGetValue(sku, out var k) ? k : null;
            if (string.IsNullOrWhiteSpace(claveOrigen)) continue;
            await using var cmd = new SqlCommand(ComprasFlujoSql.PrecioMatrizOrigen, origen);
            cmd.Parameters.Add("@k", SqlDbType.NVarChar, 40).Value = claveOrigen;
            await using var r = await cmd.ExecuteReaderAsync();
            if (await r.ReadAsync()) Asignar(c, r);
        }
    }

    private static void Asignar(CfdiConcepto c, SqlDataReader r)
    {
        // T returns the column as invariant text, or null when the column is absent or null.
        string? T(string n) { var i = Ordinal(r, n); return i < 0 || r.IsDBNull(i) ? null : Convert.ToString(r.GetValue(i), CultureInfo.InvariantCulture); }
        var i = Ordinal(r, "Precio");
        // Precio is overwritten only by a non-null Precio column. The other fields keep their
        // previous value when the row has no value for them.
        if (i >= 0 && !r.IsDBNull(i)) c.Precio = Convert.ToDecimal(r.GetValue(i), CultureInfo.InvariantCulture);
        c.VigenciaPrecio = T("Vigencia") ?? c.VigenciaPrecio;
        c.Folio = T("Folio") ?? c.Folio;
        c.RfcEmisor = T("RfcEmisor") ?? c.RfcEmisor;
        c.RfcReceptor = T("RfcReceptor") ?? c.RfcReceptor;
        c.Fecha = T("Fecha") ?? c.Fecha;
        c.Uuid = T("Uuid") ?? c.Uuid;
    }

    /// <summary>
    /// Case-insensitive name search returning -1 when absent, where GetOrdinal would throw.
    /// </summary>
    private static int Ordinal(SqlDataReader r, string n)
    {
        for (var i = 0; i < r.FieldCount; i++)
            if (string.Equals(r.GetName(i), n, StringComparison.OrdinalIgnoreCase)) return i;
        return -1;
    }
}
