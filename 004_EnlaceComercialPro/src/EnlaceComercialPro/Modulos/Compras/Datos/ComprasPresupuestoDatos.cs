/*
 * Reads and writes monthly purchase budgets keyed by scope (branch or user), entity id, year and
 * month, and sums purchase totals so callers can compare each budget with what has been spent. The
 * `eje`/`e` argument picks both the purchase column and the catalog table, and any value other
 * than the branch constant is treated as the user scope. Month-to-month copying is split into an
 * overwrite step and an insert step that share a caller-owned transaction. The copy batch table
 * `PresupuestosComprasCopiaLote` records overwritten rows, and `GuardarAsync` removes a key from
 * it when that budget is saved by hand.
 */
using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Una tabla por eje. @eje va por string fijo (nunca input del usuario),
/// @id valor. Sin N(). HIST 323: eje Sucursal usa Descripcion, no Nombre.
/// </summary>
public static class ComprasPresupuestoDatos
{
    /// <summary>
    /// Returns true only when the `PresupuestosCompras` table exists, so callers can check it
    /// before calling the other budget methods.
    /// </summary>
    public static async Task<bool> ListoAsync(IDbConnection db)
        => await db.ExecuteScalarAsync<int>(
               @"SELECT CASE WHEN OBJECT_ID('dbo.PresupuestosCompras','U') IS NOT NULL THEN 1 ELSE 0 END;") == 1;

    /// <summary>
    /// Consumo = suma de compras aprobadas en el rango (fecha de FACTURA).
    /// soloIdEje != null acota a ese elemento (el POST/listado filtra por id;
    /// el editor por mes pide el consumo del eje completo).
    /// </summary>
    public static async Task<List<PresupuestoConsumoFila>> ConsumoPorEjeAsync(
        IDbConnection db, string eje, DateTime ini, DateTime fin, int? soloIdEje = null)
    {
        // Any scope other than the branch constant groups and filters by `c.IdUsuario`.
        string col = eje == AlcancePresupuestoCompras.Sucursal ? "c.IdSucursal" : "c.IdUsuario";
        // The id condition is added only when `soloIdEje` has a value. Otherwise `@id` is still
        // sent as 0 but is not used in the SQL.
        string filtro = soloIdEje.HasValue ? $"AND {col} = @id" : "";
        // Both date bounds are inclusive and compare full datetime values. Only rows with
        // `IdEstatus = 4` are summed. With `ini` on Jan 1 and `fin` on Mar 31, each company and id
        // gets up to three rows, one per month that has purchases.
        string sql = $@"
            SELECT c.NumeroEmpresa AS Empresa, YEAR(c.Fecha) AS Anio, MONTH(c.Fecha) AS Mes,
                   {col} AS Id, CAST(SUM(c.Total) AS DECIMAL(18,2)) AS Consumo
            FROM Compra c WITH (NOLOCK)
            WHERE c.Fecha >= @ini AND c.Fecha <= @fin AND c.IdEstatus = 4 {filtro}
            GROUP BY c.NumeroEmpresa, YEAR(c.Fecha), MONTH(c.Fecha), {col};";
        // The 90-second timeout allows for scanning `Compra` over a wide date range.
        return (await db.QueryAsync<PresupuestoConsumoFila>(
            sql, new { ini, fin, id = soloIdEje ?? 0 }, commandTimeout: 90)).ToList();
    }

    /// <summary>Catálogo de ids activos del eje (alta/copia sin captura).</summary>
    public static async Task<List<PresupuestoCatalogoFila>> CatalogoEjeAsync(IDbConnection db, string eje)
    {
        // Only active rows are listed. Branches are named by `Descripcion`, and users by first
        // name plus paternal surname, trimmed.
        var list = eje == AlcancePresupuestoCompras.Sucursal
            ? await db.QueryAsync<PresupuestoCatalogoFila>(
                "SELECT IdSucursal AS Id, Descripcion AS Nombre FROM Sucursal WHERE Activo = 1 ORDER BY Descripcion;")
            : await db.QueryAsync<PresupuestoCatalogoFila>(
                "SELECT IdUsuario AS Id, LTRIM(RTRIM(Nombres + N' ' + ApellidoPaterno)) AS Nombre FROM Usuario WHERE Activo = 1 ORDER BY Nombres, ApellidoPaterno;");
        return list.ToList();
    }

    /// <summary>@eje va por string fijo (nunca input del usuario). Nombre para el POST.</summary>
    public static Task<string?> NombreEjeAsync(IDbConnection db, string eje, int id)
        => db.ExecuteScalarAsync<string?>(
            eje == AlcancePresupuestoCompras.Sucursal
                ? "SELECT Descripcion FROM Sucursal WHERE IdSucursal = @id"
                : "SELECT LTRIM(RTRIM(Nombres + N' ' + ApellidoPaterno)) FROM Usuario WHERE IdUsuario = @id",
            new { id });

    /// <summary>
    /// Yields null when no budget row exists for the scope, id, year and month.
    /// </summary>
    public static Task<decimal?> MontoAsync(IDbConnection db, string e, int id, int a, int m)
        => db.ExecuteScalarAsync<decimal?>(
            "SELECT Monto FROM PresupuestosCompras WHERE Alcance=@e AND IdEntidad=@id AND Anio=@a AND Mes=@m;",
            new { e, id, a, m });

    /// <summary>
    /// Returns the number of rows deleted, which is 0 when there was no budget for that key.
    /// </summary>
    public static Task<int> BorrarAsync(IDbConnection db, string e, int id, int a, int m)
        => db.ExecuteAsync(
            "DELETE FROM PresupuestosCompras WHERE Alcance=@e AND IdEntidad=@id AND Anio=@a AND Mes=@m;",
            new { e, id, a, m });

    /// <summary>
    /// Inserts or updates the budget for the key, then clears the key from the copy batch table if
    /// that table exists. A manually saved amount is then no longer reported as copied.
    /// </summary>
    public static Task<int> GuardarAsync(IDbConnection db, string e, int id, int a, int m,
                                         decimal monto, string? com, string u)
        => db.ExecuteAsync(@"
                IF NOT EXISTS (SELECT 1 FROM PresupuestosCompras WHERE Alcance=@e AND IdEntidad=@id AND Anio=@a AND Mes=@m)
                    INSERT INTO PresupuestosCompras (Alcance,IdEntidad,Anio,Mes,Monto,Comentario,ModificadoPor,ModificadoEl)
                    VALUES (@e,@id,@a,@m,@monto,@com,@u,SYSUTCDATETIME());
                ELSE
                    UPDATE PresupuestosCompras SET Monto=@monto, Comentario=@com,
                           ModificadoPor=@u, ModificadoEl=SYSUTCDATETIME()
                    WHERE Alcance=@e AND IdEntidad=@id AND Anio=@a AND Mes=@m;
                IF OBJECT_ID('dbo.PresupuestosComprasCopiaLote','U') IS NOT NULL
                    DELETE FROM dbo.PresupuestosComprasCopiaLote WHERE Alcance=@e AND IdEntidad=@id AND Anio=@a AND Mes=@m;",
            new { e, id, a, m, monto, com, u });

    /// <summary>
    /// Updates only the destination rows that also have a source row in the origin month, then logs
    /// those same keys in the copy batch. Comentario is not changed. Example: the origin holds ids
    /// 1 and 2 and the destination holds 2 and 3, so only id 2 is updated and logged.
    /// </summary>
    public static Task<int> CopiarSobrescribirAsync(IDbConnection db, IDbTransaction tx, string e,
                                                    int ao, int mo, int ad, int md, string u)
        => db.ExecuteAsync(@"UPDATE d SET d.Monto = s.Monto, d.ModificadoPor = @u, d.ModificadoEl = SYSUTCDATETIME()
                FROM PresupuestosCompras d
                JOIN PresupuestosCompras s ON s.Alcance=d.Alcance AND s.IdEntidad=d.IdEntidad AND s.Anio=@ao AND s.Mes=@mo
                WHERE d.Alcance=@e AND d.Anio=@ad AND d.Mes=@md;
                INSERT INTO PresupuestosComprasCopiaLote (Alcance,IdEntidad,Anio,Mes)
                SELECT d.Alcance,d.IdEntidad,d.Anio,d.Mes FROM PresupuestosCompras d
                WHERE d.Alcance=@e AND d.Anio=@ad AND d.Mes=@md AND EXISTS
                  (SELECT 1 FROM PresupuestosCompras s WHERE s.Alcance=d.Alcance AND s.IdEntidad=d.IdEntidad AND s.Anio=@ao AND s.Mes=@mo);",
            new { e, ao, mo, ad, md, u }, tx);

    /// <summary>
    /// Adds origin rows whose id has no destination row yet, leaving Comentario out. In the earlier
    /// example, id 1 is inserted. If this ran before the overwrite step in the same transaction,
    /// the overwrite would also update and log these new rows.
    /// </summary>
    public static Task<int> CopiarInsertarAsync(IDbConnection db, IDbTransaction tx, string e,
                                                int ao, int mo, int ad, int md, string u)
        => db.ExecuteAsync(@"INSERT INTO PresupuestosCompras (Alcance,IdEntidad,Anio,Mes,Monto,ModificadoPor,ModificadoEl)
                SELECT s.Alcance,s.IdEntidad,@ad,@md,s.Monto,@u,SYSUTCDATETIME()
                FROM PresupuestosCompras s
                WHERE s.Alcance=@e AND s.Anio=@ao AND s.Mes=@mo AND NOT EXISTS
                  (SELECT 1 FROM PresupuestosCompras d WHERE d.Alcance=s.Alcance AND d.IdEntidad=s.IdEntidad AND d.Anio=@ad AND d.Mes=@md);",
            new { e, ao, mo, ad, md, u }, tx);

    /// <summary>Lote de copia mostrables por mes destino (estados overwrite/skip).</summary>
    public static async Task<List<(int id, decimal monto, string? com, string? u, DateTime at)>> PresupuestosMesAsync(
        IDbConnection db, string e, int anio, int mes)
        => (await db.QueryAsync<(int id, decimal monto, string? com, string? u, DateTime at)>(@"
                SELECT IdEntidad, Monto, Comentario, ModificadoPor, ModificadoEl
                FROM PresupuestosCompras WHERE Alcance=@e AND Anio=@anio AND Mes=@mes;",
            new { e, anio, mes })).ToList();

    /// <summary>@e va por string fijo (nunca input del usuario). true si el id existe en el eje.</summary>
    public static async Task<bool> EjeExisteAsync(IDbConnection db, string e, int id)
    {
        // Counts every row with the id, whether or not it is active, unlike `CatalogoEjeAsync`,
        // which lists only active rows.
        string sql = e == AlcancePresupuestoCompras.Sucursal
            ? "SELECT COUNT(1) FROM Sucursal WHERE IdSucursal = @id;"
            : "SELECT COUNT(1) FROM Usuario WHERE IdUsuario = @id;";
        return await db.ExecuteScalarAsync<int>(sql, new { id }) != 0;
    }
}
