/*
 * Lists overtime rows in a date range as HeRow objects and saves one employee's day, with the
 * detected and authorized counts passed as det and aut.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Horas extra.</summary>
public static class HorasExtraDatos
{
    public static async Task<List<HeRow>> RangoAsync(IDbConnection db, DateTime desde, DateTime hasta)
        => (await db.QueryAsync<HeRow>(HorasExtraSql.Rango, new { desde, hasta })).ToList();

    /// <summary>
    /// Estado, nota and usuario go to the SQL unchanged, and null values are sent as database
    /// nulls.
    /// </summary>
    public static Task GuardarAsync(IDbConnection db, int exp, DateTime f, int detectados, int autorizados,
        string estado, string? nota, string? usuario)
        => db.ExecuteAsync(HorasExtraSql.Guardar, new { exp, f, det = detectados, aut = autorizados, est = estado, nota, u = usuario });
}
