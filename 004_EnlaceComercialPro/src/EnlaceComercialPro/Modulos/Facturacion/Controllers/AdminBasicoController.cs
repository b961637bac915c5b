/*
 * The record that the older FacturasSDKController.ClienteYReenvio (reenviar-factura) sends to the bridge, written
 * from that caller: the document's row of the given table as a name/value map (names ignore case);
 * null when the document has no row there. The caller checks the keys it needs (IdDocumentoSaci).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

internal static class AdminBasicoController
{
    public static async Task<Dictionary<string, object?>?> BuildBridgeRegistroWithFallbackAsync(SqlConnection conn, string tabla, long documentId)
    {
        var fila = await conn.QueryFirstOrDefaultAsync(
            $"SELECT TOP 1 * FROM [{tabla.Replace("]", "]]")}] WHERE DocumentId = @id", new { id = documentId });
        if (fila is not IDictionary<string, object?> columnas) return null;
        return new Dictionary<string, object?>(columnas, StringComparer.OrdinalIgnoreCase);
    }
}
