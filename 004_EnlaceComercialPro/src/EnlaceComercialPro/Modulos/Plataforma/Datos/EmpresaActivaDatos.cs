/*
 * Reads the active company row from dbo.EMPRESA. The name and logo queries take any row with
 * EMPRESA_ACTIVA above zero. They have no ORDER BY, so with several such rows the one returned is
 * not fixed. Conexion only creates the SqlConnection and leaves opening and disposal to the
 * caller.
 */
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Acceso a <c>dbo.Empresa</c> para la empresa activa (fila con <c>EMPRESA_ACTIVA>0</c>).
/// </summary>
public static class EmpresaActivaDatos
{
    /// <summary>
    /// Crea una conexión con la cadena de conexión dada.
    /// </summary>
    public static SqlConnection Conexion(string connectionString) => new(connectionString);

    /// <summary>
    /// Indica si la empresa activa incluye el módulo Comercial.
    /// </summary>
    public static async Task<bool> TieneComercialAsync(SqlConnection db)
    {
        // Uses EMPRESA_ACTIVA = 1 rather than > 0, so a row with value 2 counts for the name and
        // logo but not here. AppAreas must equal 'Produce' exactly.
        const string sql = "SELECT COUNT(1) FROM dbo.EMPRESA WHERE EMPRESA_ACTIVA = 1 AND AppAreas = 'Produce'";
        // COUNT never yields NULL, so ?? 0 is only a fallback. The result is true only when
        // exactly one row matches: zero rows give false, and two matching rows also give false.
        return (await db.ExecuteScalarAsync<int?>(sql) ?? 0) == 1;
    }

    /// <summary>
    /// Nombre de marca de la empresa activa (<c>EMPRESA_NOMBRE_MARCA</c>), para la tarjeta del
    /// inicio. Devuelve <c>null</c> si no hay valor.
    /// </summary>
    public static Task<string?> NombreAsync(SqlConnection db) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT EMPRESA_NOMBRE_MARCA FROM dbo.EMPRESA WHERE EMPRESA_ACTIVA > 0");

    /// <summary>
    /// Ruta del logo de la empresa activa. Devuelve <c>null</c> si no hay valor.
    /// </summary>
    public static Task<string?> RutaLogoAsync(SqlConnection db) =>
        db.QueryFirstOrDefaultAsync<string>(
            "SELECT EMPRESA_RUTA_LOGO FROM dbo.EMPRESA WHERE EMPRESA_ACTIVA > 0");
}
