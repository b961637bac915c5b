/*
 * Reads and writes public holidays with Dapper, using SQL text from FestivosSql on a connection
 * the caller supplies and keeps open or closed. Results come back as lists of (date, name) tuples,
 * which Dapper fills by column position.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Festivos.</summary>
public static class FestivosDatos
{
    /// <summary>
    /// Both bounds go to the SQL as desde and hasta; whether they are inclusive depends on that SQL
    /// text.
    /// </summary>
    public static async Task<List<(DateTime Dia, string Nombre)>> RangoAsync(IDbConnection db, DateTime desde, DateTime hasta)
        => (await db.QueryAsync<(DateTime, string)>(FestivosSql.RangoAsync, new { desde, hasta })).ToList();

    public static async Task<List<(DateTime Dia, string Nombre)>> AnioAsync(IDbConnection db, int a)
        => (await db.QueryAsync<(DateTime, string)>(FestivosSql.AnioAsync, new { a })).ToList();

    public static Task EliminarAsync(IDbConnection db, DateTime f)
        => db.ExecuteAsync(FestivosSql.Eliminar, new { f });

    public static Task GuardarAsync(IDbConnection db, DateTime f, string nombre, string? usuario)
        => db.ExecuteAsync(FestivosSql.Guardar, new { f, nombre, u = usuario });
}
