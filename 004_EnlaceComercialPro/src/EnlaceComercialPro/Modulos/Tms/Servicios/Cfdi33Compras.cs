/*
 * Reads and writes of the complement reference that CartaPorteComplementoCfdi.AsegurarAsync calls,
 * written from that caller. Their SQL is not in the source (CartaPorteSql answers ""), so the
 * complement check does not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class Cfdi33Compras
{
    /// <summary>Identidad, carpeta y transacción del documento en GENERALESCONT; (0, 0, 0) si no aparece.</summary>
    internal static Task<(long Identity, long FolderCode, long TransaccionId)> LeerDocumentoAsync(SqlConnection db, long documentId)
        => db.QueryFirstOrDefaultAsync<(long, long, long)>(CartaPorteSql.LeerDocumento, new { documentId });

    internal static Task<int> ContarRefsComplementosAsync(SqlConnection db, long inventMovId)
        => db.ExecuteScalarAsync<int>(CartaPorteSql.ContarRefsComplementos, new { inventMovId });

    /// <summary>Número de INVENTMOVS del documento y el id del primero.</summary>
    internal static Task<(int Filas, long InventMovId)> LeerInventMovsDocumentoAsync(SqlConnection db, long identity)
        => db.QueryFirstOrDefaultAsync<(int, long)>(CartaPorteSql.LeerInventMovsDocumento, new { identity });

    /// <summary>Definición "Carta Porte ECP" activa, o -1 si no existe.</summary>
    internal static async Task<int> LeerComplementoActivoAsync(SqlConnection db, SqlTransaction tx)
        => await db.ExecuteScalarAsync<int?>(CartaPorteSql.LeerComplementoActivo,
            new { nombre = CartaPorteComplementoCfdi.NombreDefinicion }, tx) ?? -1;

    internal static async Task<long> LeerRefComplementoAsync(SqlConnection db, SqlTransaction tx)
        => await db.ExecuteScalarAsync<long?>(CartaPorteSql.LeerRefComplemento, null, tx) ?? 0;

    internal static Task<long> CrearRefComplementoAsync(SqlConnection db, SqlTransaction tx, string clave, string claveXml)
        => db.ExecuteScalarAsync<long>(CartaPorteSql.CrearRefComplemento, new { clave, claveXml }, tx);

    internal static Task<int> EnlazarRefComplementoAsync(SqlConnection db, SqlTransaction tx, long refId, long identity)
        => db.ExecuteAsync(CartaPorteSql.EnlazarRefComplemento, new { refId, identity }, tx);

    internal static async Task<string> LeerClaveGlobalDocAsync(SqlConnection db, long id)
        => await db.ExecuteScalarAsync<string?>(CartaPorteSql.LeerClaveGlobalDoc, new { id }) ?? "";
}

internal static class TimbradoCfdi
{
    /// <summary>INVENTMOV del documento por carpeta y transacción; 0 si no tiene.</summary>
    internal static async Task<long> LeerInventMovIdAsync(SqlConnection db, long folderCode, long transaccionId)
        => await db.ExecuteScalarAsync<long?>(CartaPorteSql.LeerInventMovId, new { folderCode, transaccionId }) ?? 0;
}
