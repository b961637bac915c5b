/*
 * Reader of the attendance log (ASIST_BITACORA) written from its caller (SynoBex
 * AsistenciaController.AppEmpleado.cs, "centros"): the last changes of an id, as (user, date). The source holds
 * no SQL over that table, so its statement is a compile-only holder (AsistenciaTurnosSql, text not
 * in the source) and the reader answers an empty list while the holder is empty.
 */
using System.Data;
using Dapper;

namespace SynoBex.Modulos.Asistencia.Datos;

internal static class AsistenciaTurnosSql
{
    internal static string UltimosCambios => "";
}

internal static class AsistenciaTurnosDatos
{
    internal static async Task<List<(string, DateTime)>> UltimosCambiosAsync(IDbConnection db, int id, int cuantos)
    {
        if (AsistenciaTurnosSql.UltimosCambios.Length == 0) return new();
        return (await db.QueryAsync<(string, DateTime)>(AsistenciaTurnosSql.UltimosCambios, new { id, cuantos })).ToList();
    }
}
