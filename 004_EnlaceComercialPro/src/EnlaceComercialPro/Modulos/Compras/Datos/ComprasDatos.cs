/*
 * Builds SQL Server connections and connection strings for an instance. Nothing here opens a
 * connection.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>
/// Datos comunes del módulo Compras.
/// </summary>
public static class ComprasDatos
{
    /// <summary>Conexión a la base de una instancia. El llamador la abre en un <c>using</c>.</summary>
    public static SqlConnection Conexion(string cs)
    {
        return new SqlConnection(cs);
    }

    /// <summary>
    /// Cadena de conexión a la instancia sin tiempo de conexión,
    /// junto con el catálogo por defecto de la cadena original.
    /// </summary>
    public static (string ConnectionString, string CatalogoPorDefecto) CadenaInstancia(string cs)
    {
        // The catalogue is captured before any edits so the caller gets the original default
        // database. Removing either timeout spelling resets it to the builder's default.
        var b = new Microsoft.Data.SqlClient.SqlConnectionStringBuilder(cs);
        var al = b.InitialCatalog;
        b.Remove("Connect Timeout");
        b.Remove("ConnectTimeout");
        return (b.ConnectionString, al);
    }
}
