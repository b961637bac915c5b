/*
 * Opens SQL Server connections from a connection string and reads its Initial Catalog.
 */
using DbUp;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class VentasDatos
{
    public static SqlConnection Conexion(string cs) => new(cs);
    public static string NombreBase(string cs) => new SqlConnectionStringBuilder(cs).InitialCatalog;
}
