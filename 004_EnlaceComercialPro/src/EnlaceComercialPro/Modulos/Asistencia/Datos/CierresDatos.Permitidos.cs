/*
 * The member of CierresDatos that the signing part of the attendance controller (PeriodosNomina) calls and
 * that the class lacks, written from its caller: which employees of a closing the operator's
 * centres reach.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static partial class CierresDatos
{
    /// <summary>Expedientes de la lista cuyo centro de trabajo está en el alcance.</summary>
    public static async Task<HashSet<int>> EmpleadosPermitidosAsync(IDbConnection db, List<int> ids, HashSet<int> centros)
    {
        if (ids.Count == 0 || centros.Count == 0) return [];
        return (await db.QueryAsync<int>(
            "SELECT Id FROM ECP_EmpleadoExpediente WHERE Id IN @ids AND CentroTrabajoId IN @centros",
            new { ids, centros })).ToHashSet();
    }
}
