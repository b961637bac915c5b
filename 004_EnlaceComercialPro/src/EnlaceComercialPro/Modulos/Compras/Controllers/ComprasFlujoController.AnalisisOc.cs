/*
 * Members of ComprasFlujoController that the AnalizarOcHistorica piece (analizar-oc) calls and that stand in no piece:
 * the row cap of the imported sheet (the cap the source's other sheet imports use) and the two stored
 * settings it reads, whose statements are not in the source (ComprasFlujoSql, compile-only).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    internal const int MaxFilasOc = 5000;

    private static Task<string?> LeerValorDevueltoAsync(SqlConnection db) =>
        db.ExecuteScalarAsync<string?>(ComprasFlujoSql.ProveedorDevuelto);

    private static Task<string?> LeerValorDecimalAsync(SqlConnection db, SqlTransaction tx) =>
        db.ExecuteScalarAsync<string?>(ComprasFlujoSql.AnalisisOcValor, transaction: tx);
}
