/*
 * Stores and reads location validation results for hiring records in ECP_ValidacionUbicacion. Each
 * validation is a new row, and the current one is the latest by Fecha, then IdValidacion. DeAsync
 * and TodasAsync return that latest result for one record or for all records, giving null or an
 * empty dictionary when the table is missing. GuardarAsync reads the current result before writing
 * so it can return it.
 */
using System.Data;
using System.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Segunda etapa de validación de la vacante, sobre <c>ECP_ValidacionUbicacion</c>.
/// </summary>
public static class ValidacionUbicacionDatos
{
    /// <summary>¿Existe la tabla de validaciones?</summary>
    public static Task<bool> TablaAsync(IDbConnection db) =>
        db.ExisteTablaAsync("ECP_ValidacionUbicacion");

    /// <summary>Resultado de la última validación de la vacante (null si no hay).</summary>
    public static async Task<string?> DeAsync(IDbConnection db, int expedienteId)
    {
        // A missing table is treated like a record with no rows.
        if (!await TablaAsync(db)) return null;

        return await db.ExecuteScalarAsync<string?>(@"
SELECT TOP (1) Validacion
FROM ECP_ValidacionUbicacion
WHERE IdExpediente = @expedienteId
ORDER BY Fecha DESC, IdValidacion DESC;",
            new { expedienteId });
    }

    /// <summary>
    /// Última validación de cada vacante, de una sola lectura.
    /// </summary>
    public static async Task<Dictionary<int, string>> TodasAsync(IDbConnection db)
    {
        if (!await TablaAsync(db)) return [];

        // CROSS APPLY, no ROW_NUMBER sobre toda la tabla: el hijo crece sin tope y cualquier
        // otra forma lo recorre entero cada vez.
        var filas = await db.QueryAsync<(int Id, string Validacion)>(@"
SELECT v.IdExpediente AS Id, u.Validacion
FROM (SELECT DISTINCT IdExpediente FROM dbo.ECP_ValidacionUbicacion) v
CROSS APPLY (
    SELECT TOP (1) Validacion
    FROM dbo.ECP_ValidacionUbicacion
    WHERE IdExpediente = v.IdExpediente
    ORDER BY Fecha DESC, IdValidacion DESC
) u;");

        // Keys are unique because the DISTINCT subquery yields each IdExpediente once, so
        // ToDictionary does not meet duplicates.
        return filas.ToDictionary(x => x.Id, x => x.Validacion);
    }

    /// <summary>
    /// Anota una validación de la vacante, o la limpia si <paramref name="validacion"/> es null.
    /// Devuelve el resultado que tenía antes del cambio.
    /// </summary>
    public static async Task<string?> GuardarAsync(
        IDbConnection db, int expedienteId, string? validacion, string usuario)
    {
        // Unlike DeAsync, this does not check for the table first; this read and the writes below
        // expect it to exist.
        var anterior = await db.ExecuteScalarAsync<string?>(@"
SELECT TOP (1) Validacion
FROM ECP_ValidacionUbicacion
WHERE IdExpediente = @expedienteId
ORDER BY Fecha DESC, IdValidacion DESC;",
            new { expedienteId });

        if (validacion is null)
        {
            // A null validacion adds no row. It clears ArchivoFoto and Validacion on every row of
            // this record.
            await db.ExecuteAsync(
                "UPDATE ECP_ValidacionUbicacion SET ArchivoFoto = NULL, Validacion = NULL WHERE IdExpediente = @expedienteId;",
                new { expedienteId });
        }
        else
        {
            await db.ExecuteAsync(@"
INSERT INTO ECP_ValidacionUbicacion (IdExpediente, Validacion, Usuario, Fecha)
VALUES (@expedienteId, @validacion, @usuario, GETDATE());",
                new { expedienteId, validacion, usuario });
        }

        // This is the value read before the write, or null if the record had no rows.
        return anterior;
    }
}
