/*
 * The ERP database connection that FacturasSDKController.CatalogoCcc.cs opens (EnlaceSuitePro.Db.ErpDb), written
 * from that caller: an open connection on the program's DefaultConnection.
 */
using EnlaceComercialPro.Services.Maestra;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceSuitePro.Db;

public static class ErpDb
{
    public static SqlConnection Open()
    {
        var cadena = BaseMaestra.Config?.GetConnectionString("DefaultConnection");
        if (string.IsNullOrWhiteSpace(cadena)) throw new InvalidOperationException("DefaultConnection no está configurada.");
        var cn = new SqlConnection(cadena);
        cn.Open();
        return cn;
    }
}
