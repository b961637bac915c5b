/*
 * Queries SQL Server through Dapper to find suppliers by a normalized RFC, take and release
 * application locks, read monthly balances and list suppliers. Methods taking a connection string
 * open and dispose their own connection. ExistenteConRfcAsync, TomarCandadoAsync and
 * SoltarCandadoAsync instead use the caller's connection, so one transaction can take the lock,
 * check for a duplicate RFC and release the lock. ReNorm trims and uppercases OfficialNumber and
 * uses BusinessEntityKey when OfficialNumber is null or empty, so " abc1 " compares as "ABC1".
 * Callers must normalize rfcNorm the same way.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Consultas de proveedores del SDK: búsqueda por RFC normalizado, candados de
/// aplicación, saldos de un proveedor y lista de proveedores.
/// </summary>
public static class ProveedoresSdkDatos
{
    // Expresión SQL del RFC normalizado.
    const string ReNorm = "UPPER(LTRIM(RTRIM(ISNULL(NULLIF(m.OfficialNumber,''), b.BusinessEntityKey))))";

    /// <summary>
    /// Returns true when at least one WIS_BusinessEntityParent row has this beId as its
    /// PassiveParentBusinessEntityId.
    /// </summary>
    public static async Task<bool> EsProveedorEditableAsync(string cs, long beId)
    {
        await using var c = new SqlConnection(cs);
        return await c.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM dbo.WIS_BusinessEntityParent WHERE PassiveParentBusinessEntityId=@beId", new { beId }) > 0;
    }

    /// <summary>Otro proveedor (≠ beId) con el mismo RFC normalizado, o null.</summary>
    public static async Task<ProveedorConRfc?> OtroConRfcAsync(string cs, long beId, string rfcNorm)
    {
        await using var c = new SqlConnection(cs);
        // Excludes beId so an edited supplier never matches itself. A null party IsEnabled counts
        // as enabled. With several matches and no ORDER BY, the returned row is whichever SQL
        // Server reads first.
        return await c.QueryFirstOrDefaultAsync<ProveedorConRfc>($@"
          SELECT pp.PassiveParentPartyId AS PartyId, b.BusinessEntityId AS BeId, {RfcSdk.FuenteDisplay} AS Rfc
          FROM WIS_BusinessEntityParent pp
          JOIN WIS_Party pt ON pt.PartyId=pp.PassiveParentPartyId JOIN WIS_BusinessEntity b ON b.BusinessEntityId=pt.PartyId
          LEFT JOIN dbo.{TablasDatos.Metadatos} m ON m.BusinessEntityId=pt.PartyId
          WHERE {ReNorm}=@rfcNorm AND pp.PassiveParentBusinessEntityId<>@beId
            AND b.IsEnabled=1 AND ISNULL(pt.IsEnabled,1)=1",
          new { beId, rfcNorm });
    }

    /// <summary>Proveedor activo con el RFC normalizado indicado, o null.</summary>
    public static Task<ProveedorConRfc?> ExistenteConRfcAsync(SqlConnection c, string rfcNorm) =>
        c.QueryFirstOrDefaultAsync<ProveedorConRfc>($@"
          SELECT pp.PassiveParentPartyId AS PartyId, b.BusinessEntityId AS BeId, {RfcSdk.FuenteDisplay} AS Rfc
          FROM WIS_BusinessEntityParent pp
          JOIN WIS_Party pt ON pt.PartyId=pp.PassiveParentPartyId JOIN WIS_BusinessEntity b ON b.BusinessEntityId=pt.PartyId
          LEFT JOIN dbo.{TablasDatos.Metadatos} m ON m.BusinessEntityId=pt.PartyId
          WHERE {ReNorm}=@rfcNorm AND b.IsEnabled=1 AND ISNULL(pt.IsEnabled,1)=1",
          new { rfcNorm });

    /// <summary>
    /// Toma un candado de aplicación exclusivo (sp_getapplock) con dueño de
    /// transacción sobre el recurso indicado y devuelve el código de resultado.
    /// </summary>
    public static Task<int> TomarCandadoAsync(SqlConnection c, string recurso) =>
        c.ExecuteScalarAsync<int>(@"
          DECLARE @r int;
          EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive',
                                  @LockOwner = 'Transaction', @LockTimeout = 15000;
          SELECT @r;", new { res = recurso });

    /// <summary>
    /// Must use the same resource string and transaction as TomarCandadoAsync, because the lock is
    /// owned by the transaction. Ending the transaction also frees the lock.
    /// </summary>
    public static Task SoltarCandadoAsync(SqlConnection c, string recurso) =>
        c.ExecuteAsync("EXEC sp_releaseapplock @Resource=@res, @LockOwner='Transaction';", new { res = recurso });

    /// <summary>Saldos deudor y acreedor de un proveedor en un mes contable.</summary>
    public static async Task<object?> SaldosAsync(string cs, int proveedorId, int mes, int anio)
    {
        await using var c = new SqlConnection(cs);
        // Inner joins require both the type 1 debit row and the type 2 credit row for the month
        // and year. If either is missing, the result is null. The row is returned untyped with
        // DebitBalance and CreditBalance columns.
        return await c.QueryFirstOrDefaultAsync<object>(@"
            SELECT db.DebitFundPocketUseType AS DebitBalance, cr.CreditFundPocketUseType AS CreditBalance
            FROM dbo.WIS_BusinessEntityParent pp
            JOIN dbo.WIS_PocketUseSummary db ON db.PartyId=pp.PassiveParentPartyId AND db.BusinessEntityId=pp.PassiveParentBusinessEntityId
              AND db.AccountingYearId=@anio AND db.AccountingMonthId=@mes AND db.AccountingFundPocketUseTypeId=1
            JOIN dbo.WIS_PocketUseSummary cr ON cr.PartyId=pp.PassiveParentPartyId AND cr.BusinessEntityId=pp.PassiveParentBusinessEntityId
              AND cr.AccountingYearId=@anio AND cr.AccountingMonthId=@mes AND cr.AccountingFundPocketUseTypeId=2
            WHERE pp.PassiveParentPartyId=@proveedorId AND db.DebitFundPocketUseType IS NOT NULL", new { proveedorId, mes, anio });
    }

    /// <summary>Lista de proveedores del procedimiento almacenado.</summary>
    public static async Task<List<object>> ListaAsync(string cs)
    {
        await using var c = new SqlConnection(cs);
        // ToList materializes every row before the connection is disposed.
        return (await c.QueryAsync<object>("EXEC dbo.CLS_ObtenerProveedores")).Cast<object>().ToList();
    }
}
