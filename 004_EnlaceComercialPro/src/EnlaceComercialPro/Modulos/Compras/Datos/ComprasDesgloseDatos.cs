/*
 * Breakdown of one purchase order (written from its caller, the `Sql` wrapper in Web/Program.cs):
 * five row sets and a summary row read in one batch. The batch's statement is not in the source
 * (ComprasDesgloseSql, compile-only), so the breakdown does not run here.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static partial class ComprasDesgloseDatos
{
    public static async Task<(List<object>, List<object>, List<object>, List<object>, List<object>, object)> DesgloseOcAsync(
        IDbConnection db, long ocId, string nomOpc)
    {
        using var grid = await db.QueryMultipleAsync(ComprasDesgloseSql.Oc, new { ocId, nomOpc });
        var a = (await grid.ReadAsync<object>()).ToList();
        var b = (await grid.ReadAsync<object>()).ToList();
        var c = (await grid.ReadAsync<object>()).ToList();
        var d = (await grid.ReadAsync<object>()).ToList();
        var e = (await grid.ReadAsync<object>()).ToList();
        var resumen = await grid.ReadFirstOrDefaultAsync<object>() ?? new { };
        return (a, b, c, d, e, resumen);
    }
}

/// <summary>Compile-only stand-in: the order-breakdown statement is not in the source; it answers "".</summary>
internal static class ComprasDesgloseSql
{
    internal static string Oc => "";
}
