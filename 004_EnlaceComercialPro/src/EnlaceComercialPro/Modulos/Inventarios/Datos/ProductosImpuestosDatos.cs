/*
 * Reads tax and withholding catalogs and a product's tax settings from SQL Server through Dapper,
 * and writes them back. Each method opens its own SqlConnection from the given connection string,
 * so no state is shared between calls. Lookups return untyped rows, a scalar, or a count turned
 * into a bool. Both write methods run every step in one SqlTransaction and read the prior values
 * first so the caller gets them back. If the product is missing, they roll back and return an
 * empty result.
 */
using System.Collections.Generic;
using System.Data.Common;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

public static class ProductosImpuestosDatos
{
    /// <summary>
    /// Rows come back as untyped objects ordered by TaxTypeID, so callers read the TaxTypeID and
    /// TaxTypeName columns by name.
    /// </summary>
    public static async Task<IEnumerable<object>> TiposImpuestoAsync(string cs)
    {
        using var cn = new SqlConnection(cs);
        const string sql = "SELECT TaxTypeID, TaxTypeName FROM dbo.TaxType ORDER BY TaxTypeID;";
        return await cn.QueryAsync<object>(sql);
    }

    public static async Task<IEnumerable<object>> TiposRetencionAsync(string cs)
    {
        using var cn = new SqlConnection(cs);
        const string sql = "SELECT RetentionTypeID, RetentionTypeName FROM dbo.RetentionType ORDER BY RetentionTypeID;";
        return await cn.QueryAsync<object>(sql);
    }

    /// <summary>
    /// Returns null when no TaxType row matches the id.
    /// </summary>
    public static async Task<string?> NombreTipoImpuestoAsync(string cs, long taxTypeId)
    {
        using var cn = new SqlConnection(cs);
        const string sql = "SELECT TaxTypeName FROM dbo.TaxType WHERE TaxTypeID=@t;";
        return await cn.ExecuteScalarAsync<string?>(sql, new { t = taxTypeId });
    }

    /// <summary>
    /// Takes a rate linked to the type whose tax is named IVA and flagged CurrentYear = 1, and
    /// returns null when the type has no such rate.
    /// </summary>
    public static async Task<double?> TasaIvaDelTipoAsync(string cs, long taxTypeId)
    {
        using var cn = new SqlConnection(cs);
        const string sql = """
            SELECT TOP 1 tr.Rate FROM dbo.TaxTypeTaxRate ttr
            JOIN dbo.TaxRate tr ON tr.TaxRateID = ttr.TaxRateID
            JOIN dbo.Tax t ON t.TaxID = tr.TaxID
            WHERE ttr.TaxTypeID = @t AND t.Name = 'IVA' AND t.CurrentYear = 1;
            """;
        return await cn.ExecuteScalarAsync<double?>(sql, new { t = taxTypeId });
    }

    /// <summary>
    /// A linked rate below zero counts as a withholding; for example, a type linked to rates 0.16
    /// and -0.04 gives a count of 1, so the result is true.
    /// </summary>
    public static async Task<bool> TipoImpuestoIncluyeRetencionAsync(string cs, long taxTypeId)
    {
        using var cn = new SqlConnection(cs);
        const string sql = """
            SELECT COUNT(*) FROM dbo.TaxTypeTaxRate ttr
            JOIN dbo.TaxRate tr ON tr.TaxRateID = ttr.TaxRateID
            WHERE ttr.TaxTypeID = @t AND tr.Rate < 0;
            """;
        return await cn.ExecuteScalarAsync<int>(sql, new { t = taxTypeId }) > 0;
    }

    /// <summary>
    /// Any count other than zero means the retention type exists.
    /// </summary>
    public static async Task<bool> TipoRetencionExisteAsync(string cs, long retentionTypeId)
    {
        using var cn = new SqlConnection(cs);
        const string sql = "SELECT COUNT(*) FROM dbo.RetentionType WHERE RetentionTypeID=@t;";
        return await cn.ExecuteScalarAsync<int>(sql, new { t = retentionTypeId }) != 0;
    }

    // Guarda impuestos base del producto dentro de una transacción y devuelve el descriptor previo
    // junto con el resultado de la escritura.
    public static async Task<(ImpuestoBasePrevio? Prev, int MovID)> GuardarImpuestosBaseAsync(
        string cs, long id, ImpuestosBaseValores v)
    {
        using var cn = new SqlConnection(cs);
        await cn.OpenAsync();
        // The transaction covers the prior read, the log insert and the update, so a failure at
        // any step before the commit leaves the product as it was.
        using var tx = (SqlTransaction)await cn.BeginTransactionAsync();

        // Read inside the transaction so the returned prior values match the row that gets
        // overwritten.
        var prev = await cn.QueryFirstOrDefaultAsync<ImpuestoBasePrevio>(
            "SELECT ProductID, TaxTypeID, CustomTaxPerc, RetentionTypeID, ObjetoImpuesto FROM dbo.Product WHERE ProductID=@Id;",
            new { id }, tx);
        // A missing product rolls back and returns (null, 0) without writing anything.
        if (prev is null) { await tx.RollbackAsync(); return (null, 0); }

        // The insert copies the current store price into both Price and OldPrice and logs a row
        // only for the product's store named 'CARGA INICIAL'; without such a store row it inserts
        // nothing, yet the update below still runs.
        const string sql = """
            INSERT INTO dbo.ChangesProductPrice
                (ProductStoreID, Price, OldPrice, Comment, DateLastChange, Receipt,
                 SalesPrice, ListPrice, UtilityPerc, TaxID, TaxTypeID, TaxPerc,
                 MaximumRetailPrice, OldMaximumRetailPrice, OldSalesPrice, OldListPrice,
                 OldUtilityPerc, OldTaxID, OldTaxTypeID, OldTaxPerc,
                 OldMaximumTaxID, MaximumTaxID, OldMaximumTaxPerc, MaximumTaxPerc)
            SELECT ps.ProductStoreID, ps.Price, ps.Price, N'Impuestos', GETDATE(), 0,
                   ISNULL(p.SalesPrice,0), ISNULL(p.ListPrice,0), ISNULL(p.UtilityPerc,0),
                   p.TaxID, @tt, ISNULL(p.TaxTypePerc,0),
                   ISNULL(p.MaximumRetailPrice,0), 0, 0, 0, 0, 0, @tt, 0, 0, p.MaximumTaxID, 0, 0
            FROM dbo.Product p
            JOIN dbo.ProductStore ps ON ps.ProductID=p.ProductID
            JOIN dbo.Store s ON s.StoreID=ps.StoreID
            WHERE s.StoreName='CARGA INICIAL' AND p.ProductID=@Id;

            UPDATE dbo.Product SET
                TaxTypeID=@tt,
                TaxFraccion=@tp,
                CustomTaxPerc=@ctp,
                CustomFee=@cf,
                RetentionTypeID=@rt,
                RetentionFraccion=@rp,
                ObjetoImpuesto=@oi,
                Cuota=@cu,
                CuotaIVAsIEPS=@cii
            WHERE ProductID=@Id;
            """;
        // ExecuteAsync returns the affected-row count of the whole batch, so one log row plus one
        // updated product gives 2, which is returned as MovID.
        var movId = await cn.ExecuteAsync(sql, new
        {
            id,
            tt = v.TaxTypeID, tp = v.TaxFraccion, ctp = v.CustomTaxPerc, cf = v.CustomFee,
            rt = v.RetentionTypeID, rp = v.RetentionFraccion, oi = v.ObjetoImpuesto, cu = v.Cuota, cii = v.CuotaIVAsIEPS
        }, tx);

        await tx.CommitAsync();
        return (prev, movId);
    }

    /// <summary>
    /// The connection is never opened here; Dapper opens and closes it around each query, so the
    /// two reads run separately and outside any transaction.
    /// </summary>
    public static async Task<(IEnumerable<object> Imp, IEnumerable<object> Ret)> ImpuestosAdicionalesAsync(string cs, long id)
    {
        using var cn = new SqlConnection(cs);
        var imp = await cn.QueryAsync<object>(
            "SELECT Codigo, Fraccion FROM dbo.ProductCustomTax WHERE ProductID=@Id ORDER BY ID;", new { id });
        var ret = await cn.QueryAsync<object>(
            "SELECT Codigo, Fraccion FROM dbo.ProductRetentionTax WHERE ProductID=@Id ORDER BY ID;", new { id });
        return (imp, ret);
    }

    public static async Task<(string ImpList, string RetList)?> ReemplazarImpuestosAdicionalesAsync(
        string cs, long id, IReadOnlyList<ImpuestoAdicionalValor> impuestos, IReadOnlyList<ImpuestoAdicionalValor> retenciones)
    {
        using var cn = new SqlConnection(cs);
        await cn.OpenAsync();
        using var tx = (SqlTransaction)await cn.BeginTransactionAsync();

        // A zero result means the product is absent; returning null lets callers tell that case
        // apart from a product with no additional taxes.
        var exists = await ProductosEdicionDatos.ProductoVivoAsync(cn, id, tx, true);
        if (exists == 0)
        {
            await tx.RollbackAsync();
            return null;
        }

        // Each prior row becomes Codigo|Fraccion, and the rows are joined with ", ", for example
        // "A|0.08, B|0.03"; there is no ORDER BY, so the order is not fixed, and no rows give an
        // empty string.
        var impAntes = await cn.QueryAsync<string>(
            "SELECT Codigo+'|'+CONVERT(nvarchar(30),Fraccion) FROM dbo.ProductCustomTax WHERE ProductID=@Id;", new { id }, tx);
        var impList = string.Join(", ", impAntes);
        var retAntes = await cn.QueryAsync<string>(
            "SELECT Codigo+'|'+CONVERT(nvarchar(30),Fraccion) FROM dbo.ProductRetentionTax WHERE ProductID=@Id;", new { id }, tx);
        var retList = string.Join(", ", retAntes);

        // Deleting both sets first makes this a full replacement, so empty input lists leave the
        // product with no additional taxes or withholdings.
        await cn.ExecuteAsync("DELETE FROM dbo.ProductCustomTax WHERE ProductID=@Id;", new { id }, tx);
        await cn.ExecuteAsync("DELETE FROM dbo.ProductRetentionTax WHERE ProductID=@Id;", new { id }, tx);

        // There is one insert per entry; a failing insert throws before the commit, and the
        // disposed transaction discards the deletes as well.
        foreach (var imp in impuestos)
            await cn.ExecuteAsync("INSERT INTO dbo.ProductCustomTax (ProductID,Codigo,Fraccion) VALUES (@Id,@code,@perc);",
                new { id, code = imp.Codigo, perc = imp.Fraccion }, tx);

        foreach (var ret in retenciones)
            await cn.ExecuteAsync("INSERT INTO dbo.ProductRetentionTax (ProductID,Codigo,Fraccion) VALUES (@Id,@code,@perc);",
                new { id, code = ret.Codigo, perc = ret.Fraccion }, tx);

        await tx.CommitAsync();

        // The returned lists describe the values before the replacement, not the new ones.
        return (impList, retList);
    }
}
