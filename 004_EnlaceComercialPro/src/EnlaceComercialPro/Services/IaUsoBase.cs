/*
 * Supplies the global catalog's connection string from configuration and derives the active
 * company from a request's connection string.
 */
using EnlaceSuite;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Raíz compartida de las cuentas de uso de IA: la fuente de verdad del presupuesto y del gasto.
/// La cadena de conexión sale del catálogo global; la empresa, del catálogo de la conexión activa.
/// </summary>
public static class IaUsoBase
{
    /// <summary>Cadena del catálogo global leída de la configuración; cadena vacía si no se resuelve.</summary>
    public static string ConexionGlobal(IConfiguration cfg)
    {
        // A null result from the reader becomes an empty string, so callers test for empty rather
        // than null.
        return EnlaceGestionConfigReader.ExplicarCadenaIntegraciones(cfg, "EnlaceNegocio") ?? "";
    }

    /// <summary>La empresa activa desde la cadena de conexión de la petición: su InitialCatalog.</summary>
    public static string? EmpresaDe(string conexionActiva)
    {
        if (string.IsNullOrWhiteSpace(conexionActiva))
        {
            return null;
        }
        try
        {
            // For example, "Server=s;Initial Catalog=Ventas" gives Ventas, and the Database
            // keyword works too. A malformed string makes the builder throw, and the catch turns
            // that into null, the same as a blank catalog.
            var catalogo = new SqlConnectionStringBuilder(conexionActiva).InitialCatalog;
            return string.IsNullOrWhiteSpace(catalogo) ? null : catalogo;
        }
        catch { return null; }
    }
}
