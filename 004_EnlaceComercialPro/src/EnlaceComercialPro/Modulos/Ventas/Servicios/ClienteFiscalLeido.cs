/*
 * Reads one customer's tax fields for ReglasResumenFiscal, and builds the summary from them.
 * Written from the caller (ResumenFiscalServicio) with the query of the older cliente-resumen-fiscal
 * action (Controllers/EnlaceComercialProController.cs) and the regime column the older RFC search
 * reads (orgBusinessEntityCFD.TaxRegime, Controllers/CatalogosController.cs).
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public sealed partial record ClienteFiscalLeido
{
    public static async Task<ClienteFiscalLeido?> ObtenerAsync(SqlConnection db, long id)
    {
        // The seller column differs between versions of the ERP database.
        var orgCols = (await db.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='orgCustomer'"))
            .ToHashSet(StringComparer.OrdinalIgnoreCase);
        string salesRepSql = orgCols.Contains("SalesRepContactID") ? "c.SalesRepContactID" :
                             orgCols.Contains("SalesRepID")        ? "c.SalesRepID" :
                             "CAST(NULL AS BIGINT)";

        var sql = $@"
            SELECT TOP 1
                b.BusinessEntityID,
                b.OfficialName,
                b.BusinessEntityKey AS RFC,
                cfd.TaxRegime AS RegimenFiscal,
                c.MetodoPago,
                c.FormaPago,
                c.ReceptorUsoCFDI AS UsoCFDI,
                c.CurrencyID,
                cur.CurrencyKey   AS MonedaCodigo,
                cur.CurrencyName  AS MonedaNombre,
                {salesRepSql} AS SalesRepID,
                ISNULL(c.BlackListStatusID, 0) AS BlackListStatusID,
                c.DeletedOn,
                b.DeletedOn AS BeDeletedOn
            FROM orgBusinessEntity b WITH(NOLOCK)
            OUTER APPLY (SELECT TOP 1 * FROM orgCustomer oc WITH(NOLOCK)
                         WHERE oc.BusinessEntityID = b.BusinessEntityID
                           AND oc.DeletedOn IS NULL
                         ORDER BY oc.CreatedOn ASC) c
            LEFT JOIN engCurrency cur WITH(NOLOCK) ON cur.CurrencyID = c.CurrencyID
            LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK) ON cfd.BusinessEntityID = b.BusinessEntityID
            WHERE b.BusinessEntityID = @id";

        var row = await db.QueryFirstOrDefaultAsync<dynamic>(sql, new { id });
        return row is null ? null : DesdeFila((IDictionary<string, object?>)row);
    }

    /// <summary>
    /// Blank text becomes null, numbers are read through their text, and the customer counts as
    /// deleted when either its customer row or its business entity carries a DeletedOn.
    /// </summary>
    internal static ClienteFiscalLeido DesdeFila(IDictionary<string, object?> d)
    {
        string? Txt(string k) => d.TryGetValue(k, out var v) && v is not null && !string.IsNullOrWhiteSpace(v.ToString()) ? v.ToString()!.Trim() : null;
        long? Num(string k) => long.TryParse(Txt(k), out var n) ? n : null;

        return new ClienteFiscalLeido(
            Nombre: Txt("OfficialName") ?? "",
            Rfc: Txt("RFC")?.ToUpperInvariant(),
            RegimenReal: Txt("RegimenFiscal"),
            MetodoPago: Txt("MetodoPago"),
            FormaPago: Txt("FormaPago"),
            UsoCfdi: Txt("UsoCFDI"),
            MonedaCodigo: Txt("MonedaCodigo"),
            MonedaNombre: Txt("MonedaNombre"),
            CurrencyId: Num("CurrencyID") ?? 0,
            SalesRepId: Num("SalesRepID"),
            BlackListStatusId: (int)(Num("BlackListStatusID") ?? 0),
            Eliminado: Txt("DeletedOn") is not null || Txt("BeDeletedOn") is not null);
    }
}

public sealed partial record ResumenFiscalCliente
{
    public static ResumenFiscalCliente DesdeCliente(ClienteFiscalLeido c) => ReglasResumenFiscal.Evaluar(c);
}
