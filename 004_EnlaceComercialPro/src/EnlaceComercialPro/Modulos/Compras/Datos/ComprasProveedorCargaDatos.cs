/*
 * Queries the `ProveedorCargaXML` upload table. It returns a filtered list of up to 500 rows
 * without the XML column, the raw XML bytes of one upload, and the file fields of one upload. Each
 * call is a single query that only reads. Search terms and ids are passed as parameters, while
 * state filters are fixed SQL fragments chosen from the `estado` argument.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Datos crudos capa 4: busquedas parametrizadas en ProveedorCargaXML, leer el
/// XML (varbinary(max)) SOLO en la accion de descarga, y el traza de archivo
/// (manifiesto capa 6) del CFDI enlazado.
/// </summary>
public static class ComprasProveedorCargaDatos
{
    /// <summary>
    /// Una fila de la bandeja: solo nombre/RFC/folio/fecha/estado/emitido-a. El XML
    /// no se trae aqui (varbinary(max) pesa y no hace falta para pintar la fila).
    /// Filtros: estado + search (RFC o nombre del emisor).
    /// </summary>
    public static async Task<List<object>> CargasAsync(
        IDbConnection db, string? estado, string? search)
    {
        // `TOP (500)` applies after the `ORDER BY` appended below, so it returns the 500 most
        // recent uploads by `FechaTimbrado`.
        var sb = new System.Text.StringBuilder(@"
SELECT TOP (500)
    IdProveedorCargaXML, NombreEmisorCFDI, RfcEmisorCFDI, FolioOC, FechaTimbrado,
    Total, Estado, EmpresaReceptor, SucursalReceptor, CompraEnlazada, FechaUltimaLectura
FROM dbo.ProveedorCargaXML
WHERE 1=1");
        var p = new DynamicParameters();
        if (!string.IsNullOrWhiteSpace(search))
        {
            sb.Append(" AND (RfcEmisorCFDI LIKE @search OR NombreEmisorCFDI LIKE @search)");
            // The search text is trimmed and wrapped in `%` to match anywhere in the RFC or the
            // issuer name. A null or whitespace-only search adds no condition.
            p.Add("search", $"%{search.Trim()}%");
        }
        // The comparison is ordinal and case-sensitive. A null `estado`, or any value other than
        // "pending" or "rejected", adds no state filter.
        if (string.Equals(estado, "pending", StringComparison.Ordinal))
        {
            // "pending" covers four stored states, so it also shows uploads that have already
            // moved beyond pending.
            sb.Append(" AND Estado IN ('pendiente','en_compra','procesado','pagado')");
        }
        else if (string.Equals(estado, "rejected", StringComparison.Ordinal))
        {
            sb.Append(" AND Estado = 'rechazado'");
        }

        // SIEMPRE las mas recientes primeras (descendente por fecha de timbrado).
        sb.Append(" ORDER BY FechaTimbrado DESC");

        // Because the rows are read as `object`, they come back as Dapper dynamic rows carrying
        // the selected column names.
        var rows = await db.QueryAsync<object>(sb.ToString(), p);
        return rows.ToList();
    }

    /// <summary>XML crudo de una carga (descarga de "Ver XML" y anexos).</summary>
    public static Task<byte[]?> XmlAsync(IDbConnection db, long id)
        => db.ExecuteScalarAsync<byte[]?>(
            "SELECT XmlOriginal FROM dbo.ProveedorCargaXML WHERE IdProveedorCargaXML = @id",
            new { id });

    /// <summary>Archivos del CFDI (manifiesto capa 6) + campos para re-enfocar filtros.</summary>
    public static Task<dynamic?> ArchivosAsync(IDbConnection db, long id)
        => db.QueryFirstOrDefaultAsync<dynamic>(@"
SELECT FolioOC, EmpresaReceptor, SucursalReceptor, Archivos, ArchivosJson
FROM dbo.ProveedorCargaXML WHERE IdProveedorCargaXML = @id",
            new { id });
}
