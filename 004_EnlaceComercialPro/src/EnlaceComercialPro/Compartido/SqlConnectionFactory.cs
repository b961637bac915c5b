/*
 * SqlConnectionFactory, written from its callers (ProductosSDKController.ImportacionEjecutar.cs): an opened connection
 * for the given connection string; the caller owns and disposes it.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public static class SqlConnectionFactory
{
    public static Task<SqlConnection> OpenAsync(string connectionString)
        => EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosImportDatos.AbrirAsync(connectionString);
}
