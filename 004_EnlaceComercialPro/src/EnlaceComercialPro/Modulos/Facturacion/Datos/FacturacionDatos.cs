/*
 * Creates SQL Server connection objects from a given string, returned unopened, and reads a
 * connection string's database name without letting parsing errors escape.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public static class FacturacionDatos
{
    /// <summary>Abre conexión a una cadena arbitraria.</summary>
    public static SqlConnection Conexion(string cs) => new(cs);

    /// <summary>Nombre de la base de datos (Initial Catalog) de una cadena de conexión.</summary>
    public static string NombreBase(string cs)
    {
        // Any exception from parsing the string gives back an empty name instead of propagating.
        try { return new SqlConnectionStringBuilder(cs).InitialCatalog ?? ""; }
        catch { return ""; }
    }
}
