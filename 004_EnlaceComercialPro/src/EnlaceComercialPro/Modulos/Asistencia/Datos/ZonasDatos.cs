/*
 * Reads work centres from ECP_CentroTrabajo. PorCentroAsync maps every centre id to its trimmed
 * zone name, and CentrosActivosAsync lists only the centres with OPERATIVO = 1.
 */
using System.Data;
using System.Linq;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Los centros de trabajo reales de la empresa (<c>ECP_CentroTrabajo</c>, el catálogo que
/// mantiene Administración). No son una tabla propia: son una vista de sólo lectura sobre
/// ésa, para que el día que se agregue una SUCURSAL aparezca en la lista sola en vez de
/// depender de un INSERT manual.
/// </summary>
public static class ZonasDatos
{
    /// <summary>IdCentro → Zona.</summary>
    public static async Task<Dictionary<int, string>> PorCentroAsync(IDbConnection db)
    {
        // Checks sys.columns first, so a database whose ECP_CentroTrabajo lacks
        // DescripcionSinEspacios gets an empty map instead of a query error. A missing table also
        // yields 0, because OBJECT_ID then matches no column.
        var col = await db.ExecuteScalarAsync<int?>(@"
SELECT CASE WHEN EXISTS(SELECT 1 FROM sys.columns
               WHERE object_id = OBJECT_ID('dbo.ECP_CentroTrabajo') AND name = 'DescripcionSinEspacios')
       THEN 1 ELSE 0 END;");

        if (col != 1) return new Dictionary<int, string>();

        var filas = await db.QueryAsync<(int Centro, string Zona)>(
            "SELECT IdCentro AS Centro, DescripcionSinEspacios AS Zona FROM dbo.ECP_CentroTrabajo;");

        // Zone names are stored without their surrounding spaces, and each IdCentro becomes one
        // dictionary key.
        return filas.ToDictionary(x => x.Centro, x => (x.Zona ?? string.Empty).Trim());
    }

    /// <summary>Centros que tienen vacantes asignadas (OPERATIVO = 1).</summary>
    public static Task<IEnumerable<(int Centro, string? Zona)>> CentrosActivosAsync(IDbConnection db) =>
        db.QueryAsync<(int Centro, string? Zona)>(
            "SELECT IdCentro AS Centro, DescripcionSinEspacios AS Zona FROM dbo.ECP_CentroTrabajo WHERE OPERATIVO = 1;");
}
