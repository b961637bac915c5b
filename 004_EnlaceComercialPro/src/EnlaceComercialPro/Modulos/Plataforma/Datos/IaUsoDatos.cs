/*
 * Summarises AI usage recorded in conl_IaUso: one method checks that the table exists, and
 * ResumenAsync runs five queries in turn on one connection to build totals, breakdowns by feature,
 * provider and day, and the latest calls.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>SQL puro del registro de uso de IA.</summary>
public static class IaUsoDatos
{
    public static async Task<bool> TablaExisteAsync(string conn)
    {
        await using var db = new SqlConnection(conn);
        // True only for exactly one match, so a missing table gives false.
        int n = await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.tables WHERE name='conl_IaUso'");
        return n == 1;
    }

    /// <summary>
    /// Rows are Dapper dynamic objects whose property names come from the queries' AS aliases.
    /// </summary>
    public sealed record Resumen(object Total,
        IReadOnlyList<object> PorFeature, IReadOnlyList<object> PorProveedor,
        IReadOnlyList<object> PorDia, IReadOnlyList<object> Recientes);

    public static async Task<Resumen> ResumenAsync(string conn, int dias, int offsetMinutos)
    {
        await using var db = new SqlConnection(conn);
        var p = new { d = dias, off = offsetMinutos };
        // An aggregate without GROUP BY always returns one row, so this works even when no calls
        // fall in the window, and the sums then come back NULL. Exito other than 1, NULL included,
        // counts as an error.
        dynamic total = await db.QueryFirstAsync(@"
SELECT COUNT(*) AS llamadas,
       SUM(ISNULL(TokensEntrada,0)) AS tokensEntrada,
       SUM(ISNULL(TokensSalida,0))  AS tokensSalida,
       SUM(ISNULL(TokensTotales,0)) AS tokensTotales,
       SUM(ISNULL(CostoUSD,0))      AS costoUsd,
       SUM(CASE WHEN Exito=1 THEN 0 ELSE 1 END) AS errores
FROM conl_IaUso WHERE Fecha >= DATEADD(DAY,-@d,GETUTCDATE())", p);

        var porFeature = (await db.QueryAsync(@"
SELECT Feature AS feature, COUNT(*) AS llamadas, SUM(ISNULL(TokensTotales,0)) AS tokens,
       SUM(ISNULL(CostoUSD,0)) AS costoUsd
FROM conl_IaUso WHERE Fecha >= DATEADD(DAY,-@d,GETUTCDATE())
GROUP BY Feature ORDER BY tokens DESC;", p)).ToList();

        var porProveedor = (await db.QueryAsync(@"
SELECT Proveedor AS proveedor, Modelo AS modelo, COUNT(*) AS llamadas,
       SUM(ISNULL(TokensTotales,0)) AS tokens, SUM(ISNULL(CostoUSD,0)) AS costoUsd
FROM conl_IaUso WHERE Fecha >= DATEADD(DAY,-@d,GETUTCDATE())
GROUP BY Proveedor, Modelo ORDER BY tokens DESC;", p)).ToList();

        // Fecha is shifted by offsetMinutos before it is cut to a date: with off = -300, a call at
        // 03:00 UTC on the 10th counts for the 9th.
        var porDia = (await db.QueryAsync(@"
SELECT CONVERT(date, DATEADD(MINUTE, @off, Fecha)) AS dia, COUNT(*) AS llamadas,
       SUM(ISNULL(TokensTotales,0)) AS tokens, SUM(ISNULL(CostoUSD,0)) AS costoUsd
FROM conl_IaUso WHERE Fecha >= DATEADD(DAY,-@d,GETUTCDATE())
GROUP BY CONVERT(date, DATEADD(MINUTE, @off, Fecha)) ORDER BY dia;", p)).ToList();

        // Takes the 20 newest calls regardless of dias.
        var recientes = (await db.QueryAsync(@"
SELECT TOP 20 Fecha AS fecha, Feature AS feature, Proveedor AS proveedor, Modelo AS modelo,
       ISNULL(TokensTotales,0) AS tokensTotales, ISNULL(CostoUSD,0) AS costoUsd, Exito AS exito
FROM conl_IaUso ORDER BY Fecha DESC;", p)).ToList();

        return new Resumen(total, porFeature, porProveedor, porDia, recientes);
    }
}
