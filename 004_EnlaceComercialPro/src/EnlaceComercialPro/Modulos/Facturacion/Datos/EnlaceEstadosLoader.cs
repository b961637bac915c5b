/*
 * Reads of the Enlace_Estados rows that FacturasSDKController.EnlazarBancor checks before linking a document,
 * written from that caller. Their statements are not in the source: EnlaceEstadosSql is a
 * compile-only stand-in (every member ""), so these reads do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceSuite.Facturacion.EnlaceEstados;

public static class EnlaceEstadosLoader
{
    // The row of a correlative whatever its tipo_estado; null when there is none.
    public static Task<dynamic?> CargarSinFiltroEstado(SqlConnection cn, long correlativo)
        => cn.QueryFirstOrDefaultAsync<dynamic?>(EnlaceEstadosSql.PorCorrelativo, new { correlativo });

    public static Task<dynamic?> CargarPorCorrelativoERP(SqlConnection cn, string correlativoERP)
        => cn.QueryFirstOrDefaultAsync<dynamic?>(EnlaceEstadosSql.PorCorrelativoErp, new { correlativoERP });

    // Count of the valid documents related to the correlative.
    public static Task<int> BuscarPedidoDuplicado(SqlConnection cn, long correlativo)
        => cn.ExecuteScalarAsync<int>(EnlaceEstadosSql.Relacionados, new { correlativo });
}

/* Compile-only stand-in: these statements are not in the source; each answers "". */
internal static class EnlaceEstadosSql
{
    internal static string PorCorrelativo => "";
    internal static string PorCorrelativoErp => "";
    internal static string Relacionados => "";
}
