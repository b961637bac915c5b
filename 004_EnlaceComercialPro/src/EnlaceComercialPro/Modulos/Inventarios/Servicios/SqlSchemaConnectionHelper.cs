/*
 * SqlSchemaConnectionHelper, written from its caller (ProductosSDKController.ImportacionPrevia.cs): an opened
 * connection for the given connection string; the caller owns and disposes it.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class SqlSchemaConnectionHelper
{
    public static Task<SqlConnection> OpenConnectionAsync(string connectionString) => ProductosImportDatos.AbrirAsync(connectionString);
}
