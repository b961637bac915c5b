/*
 * The shift swap's resolution (AsistenciaController.Supervision.cs, "permutas/resolver"), written from its
 * caller over the swaps table the module's own SQL uses (AsistPermutas, PermutasDatos): the swap's
 * header read under an update lock (id 0 when it does not exist) and its mark as approved or
 * rejected.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class AsistenciaPermutaAplicador
{
    public static Task<(int PermutaId, int SolicitanteId, int DestinoId, DateTime FechaSolicitante, DateTime FechaDestino, int? CentroId, string Estado)>
        LeerYBloquearAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, int, int, DateTime, DateTime, int?, string)>(
            "SELECT PermutaId, ExpedientePideId, ExpedienteDaId, FechaInicio, FechaFin, CentroOrigenId, Estado " +
            "FROM AsistPermutas WITH (UPDLOCK, ROWLOCK) WHERE PermutaId=@id", new { id });

    public static Task<int> MarcarResueltaAsync(IDbConnection db, int id, bool aprobar, string usuario, string? nota, IDbTransaction? tx)
        => PermutasDatos.ResolverAsync(db, id, aprobar, usuario, nota ?? "", tx);
}
