/*
 * Stores shift swaps between two employee records as a header row in AsistPermutas and one
 * AsistPermutaDias row per exchanged day, using Dapper over a connection the caller supplies. A
 * save runs the overlap checks first. InsertarAsync then returns the new PermutaId that
 * GuardarDiasAsync needs, and all of these calls accept the same tx so they can share one
 * transaction. A swap starts as PENDIENTE, or as AUTORIZADA at insert, and later becomes
 * AUTORIZADA, RECHAZADA or CANCELADA. Only PENDIENTE and AUTORIZADA rows count as clashes, and
 * every date overlap test includes both ends.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Permutas entre empleados con autorizacion.</summary>
public static class PermutasDatos
{
    /// <summary>
    /// Returns the active calendar id assigned to the record on that date. It returns null when the
    /// calendar table is empty, when no active row matches, or when the id is zero or negative.
    /// </summary>
    public static async Task<int?> TurnoDelDiaAsync(IDbConnection db, int expedienteId, DateTime fecha)
    {
        // Any row at all makes this 1; an empty table returns null before any per-record lookup.
        var hayCalendario = await db.ExecuteScalarAsync<int?>("SELECT TOP 1 1 FROM AsistCalendario");
        if (hayCalendario != 1) return null;
        // Only the date part of fecha is compared. With no matching row Dapper yields the default
        // tuple (0, null), which the Encontrado check turns into null.
        var r = await db.QueryFirstOrDefaultAsync<(int Encontrado, int? TurnoId)>(
            "SELECT 1 AS Encontrado, CalendarioId AS TurnoId FROM AsistExpedienteCalendario " +
            "WHERE ExpedienteId=@expedienteId AND Fecha=@f AND Activo=1",
            new { expedienteId, f = fecha.Date });
        // Example: a match with TurnoId 7 returns 7; a match with TurnoId 0 or null returns null.
        return r.Encontrado == 1 && r.TurnoId is > 0 ? r.TurnoId : null;
    }

    /// <summary>
    /// PendientesPeriodoAsync uses this to return an empty list instead of querying a table that
    /// does not exist.
    /// </summary>
    public static Task<bool> TablaAsync(IDbConnection db) => Plataforma.Datos.EsquemaDatos.ExisteTablaAsync(db, "AsistPermutas");

    /// <summary>
    /// Gathers the requester and giver of every PENDIENTE or AUTORIZADA swap overlapping the range,
    /// skipping the swap excluirPermuta names when it is set. It keeps those equal to idA or idB
    /// and returns the first with its name. With no hit the result is (0, null), so callers test
    /// Confirma == 1.
    /// </summary>
    public static Task<(int Confirma, string Nombre)> ChoqueAsync(IDbConnection db, int idA, int idB, DateTime desde, DateTime hasta, int? excluirPermuta) =>
        db.QueryFirstOrDefaultAsync<(int, string)>(
            "SELECT TOP 1 1 AS Confirma, X.Nombre FROM (" +
            " SELECT p.ExpedientePideId AS Eid FROM AsistPermutas p WHERE p.Estado IN ('PENDIENTE','AUTORIZADA') " +
            "  AND p.FechaFin >= @desde AND p.FechaInicio <= @hasta AND (@ex IS NULL OR p.PermutaId <> @ex) " +
            " UNION ALL SELECT p.ExpedienteDaId FROM AsistPermutas p WHERE p.Estado IN ('PENDIENTE','AUTORIZADA') " +
            "  AND p.FechaFin >= @desde AND p.FechaInicio <= @hasta AND (@ex IS NULL OR p.PermutaId <> @ex) " +
            ") ch INNER JOIN Expediente X ON X.Expediente=ch.Eid WHERE ch.Eid IN (@idA,@idB)",
            new { idA, idB, desde, hasta, ex = excluirPermuta });

    /// <summary>Verdadero si alguno de los dos ya tiene una permuta PENDIENTE o AUTORIZADA dentro del periodo (incluida dentro del rango). Se usa para impedir guardar una permuta nueva y evitar que se dupliquen.</summary>
    public static async Task<bool> HayChoqueAsync(IDbConnection db, IDbTransaction? tx, int a, int b, DateTime desde, DateTime hasta)
    {
        // Nothing is excluded here, unlike ChoqueAsync, and either employee may appear on either
        // side of an existing swap.
        const string SQL =
            "SELECT COUNT(*) FROM AsistPermutas " +
            " WHERE (ExpedientePideId IN (@a,@b) OR ExpedienteDaId IN (@a,@b)) " +
            " AND Estado IN ('PENDIENTE','AUTORIZADA') " +
            " AND FechaFin >= @desde AND FechaInicio <= @hasta";
        // Example: an authorized swap covering the 5th to the 10th and a request for the 10th to
        // the 12th share the 10th, so the count is 1 and the result is true.
        return await db.ExecuteScalarAsync<int>(SQL, new { desde, hasta, a, b }, tx) > 0;
    }

    /// <summary>Inserta la cabecera de la permuta. Si se autoriza, registra la aprobacion y la fecha en el propio registro. Devuelve la PermutaId creada.</summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction? tx, int a, int b, DateTime desde, DateTime hasta, int? centroId, string? motivo, bool autorizada, string usuario) =>
        db.ExecuteScalarAsync<int>(
            "INSERT INTO AsistPermutas (ExpedientePideId, ExpedienteDaId, FechaInicio, FechaFin, CentroOrigenId, " +
            "  Motivo, TipoPermuta, Estado, CreadoPor, AutorizadaPor, AutorizadaEn) OUTPUT INSERTED.PermutaId " +
            "VALUES (@a, @b, @desde, @hasta, @c, @motivo, 'INTERNA', @est, @u, @res, @fres)",
            new { a, b, desde, hasta, c = centroId, motivo,
                  est = autorizada ? "AUTORIZADA" : "PENDIENTE", u = usuario, res = autorizada ? usuario : null,
                  fres = autorizada ? (DateTime?)DateTime.Now : null }, tx);

    /// <summary>Sustituye los dias intercambiados de la permuta, con los TurnoId de A y de B de cada dia.</summary>
    public static async Task GuardarDiasAsync(IDbConnection db, IDbTransaction? tx, int permutaId, int a, int b,
        IEnumerable<(DateTime Fecha, int TurnoA, int TurnoB)> dias)
    {
        // Clears both worked totals so they are computed again from the new day rows.
        await db.ExecuteAsync(
            "UPDATE AsistPermutas SET TotalLaboradosPrimero=NULL, TotalLaboradosSegundo=NULL WHERE PermutaId=@permutaId; " +
            "DELETE FROM AsistPermutaDias WHERE PermutaId=@permutaId",
            new { permutaId }, tx);

        // The parameters cross over so each employee takes the other's shift. TurnoIdOriginalA and
        // TurnoIdDePermutaB get TurnoA, and TurnoIdOriginalB and TurnoIdDePermutaA get TurnoB.
        // Example: (TurnoA 3, TurnoB 8) stores A 3→8 and B 8→3. One INSERT runs per day, and an
        // empty sequence inserts nothing.
        foreach (var d in dias)
            await db.ExecuteAsync(
                "INSERT INTO AsistPermutaDias (PermutaId, Fecha, TurnoIdOriginalA, TurnoIdDePermutaA, TurnoIdOriginalB, TurnoIdDePermutaB) " +
                "VALUES (@p, @f, @tb, @ta, @ta, @tb)",
                new { p = permutaId, a, b, f = d.Fecha, tb = d.TurnoA, ta = d.TurnoB }, tx);
    }

    /// <summary>Permutas del periodo con el nombre de ambos empleados (vista del supervisor).</summary>
    public static async Task<List<(int PermutaId, int Idx, string Nombre, int Cuantos, string Motivo, DateTime Desde, DateTime Hasta, int? TotalP, string Estado, string CreadoPor, string? AutorizadaPor, string? CanceladaPor, string? MotivoCancelacion, string? MotivoRechazo)>> ListaAsync(IDbConnection db, DateTime d0, DateTime d1)
    {
        // Only the requester is joined, so each swap yields one row; Cuantos is its number of
        // stored days.
        const string SQL =
            "SELECT P.PermutaId, P.ExpedientePideId, E.Nombre, " +
            "  (SELECT COUNT(*) FROM AsistPermutaDias D WHERE D.PermutaId=P.PermutaId) AS Cuantos, " +
            "  P.Motivo, P.FechaInicio AS Desde, P.FechaFin AS Hasta, P.TotalLaboradosPrimero AS TotalP, P.Estado, " +
            "  P.CreadoPor, P.AutorizadaPor, P.CanceladaPor, P.MotivoCancelacion, P.MotivoRechazo " +
            "FROM AsistPermutas P INNER JOIN Expediente E ON E.Expediente=P.ExpedientePideId " +
            "WHERE P.FechaFin>=@d0 AND P.FechaInicio<=@d1 ORDER BY P.FechaInicio, E.Nombre";
        // Dapper fills value tuples by column position, so Idx receives ExpedientePideId and the
        // column order must match the tuple.
        return (await db.QueryAsync<(int PermutaId, int Idx, string Nombre, int Cuantos, string Motivo, DateTime Desde, DateTime Hasta, int? TotalP, string Estado, string CreadoPor, string? AutorizadaPor, string? CanceladaPor, string? MotivoCancelacion, string? MotivoRechazo)>(SQL, new { d0, d1 })).ToList();
    }

    /// <summary>Permutas pendientes con traslape con el periodo y con el nombre del solicitante y del destino y el centro de cada expediente.</summary>
    public static async Task<List<(int PermutaId, int Pide, string NombrePide, string NombreDa, DateTime Desde, DateTime Hasta, string Motivo, string CentroPide, string CentroDa, int? CentroOrigenId)>>
        PendientesPeriodoAsync(IDbConnection db, DateTime ini, DateTime fin, int? centro)
    {
        if (!await TablaAsync(db)) return new();
        // The giver's center is the highest CentroOperacionId among that record's EmpleadoSINCO
        // rows. Missing center names become empty strings, and a null centro lists every origin
        // center.
        const string SQL =
            "SELECT P.PermutaId, P.ExpedientePideId AS Pide, EP.Nombre AS NombrePide, ED.Nombre AS NombreDa, " +
            "       P.FechaInicio AS Desde, P.FechaFin AS Hasta, P.Motivo, " +
            "       ISNULL(CP.Nombre,'') AS CentroPide, ISNULL(CD.Nombre,'') AS CentroDa, P.CentroOrigenId " +
            "FROM AsistPermutas P INNER JOIN Expediente EP ON EP.Expediente=P.ExpedientePideId " +
            "INNER JOIN Expediente ED ON ED.Expediente=P.ExpedienteDaId " +
            "LEFT JOIN CentroOperacion CP ON CP.CentroOperacionId=P.CentroOrigenId " +
            "LEFT JOIN (SELECT XEmpleadoId, MAX(CentroOperacionId) AS CentroOperacionId FROM EmpleadoSINCO WHERE XEmpleadoId IS NOT NULL GROUP BY XEmpleadoId) ESC ON ESC.XEmpleadoId=ED.Expediente " +
            "LEFT JOIN CentroOperacion CD ON CD.CentroOperacionId=ESC.CentroOperacionId " +
            "WHERE P.Estado='PENDIENTE' AND P.FechaFin>=@ini AND P.FechaInicio<=@fin AND (@c IS NULL OR P.CentroOrigenId=@c) " +
            "ORDER BY P.FechaInicio";
        return (await db.QueryAsync<(int PermutaId, int Pide, string NombrePide, string NombreDa, DateTime Desde, DateTime Hasta, string Motivo, string CentroPide, string CentroDa, int? CentroOrigenId)>(SQL, new { ini, fin, c = centro })).ToList();
    }

    /// <summary>
    /// Reads one swap header by id; an unknown id gives the default tuple, with PermutaId 0 and a
    /// null Estado.
    /// </summary>
    public static Task<(int PermutaId, int ExpedientePideId, int ExpedienteDaId, DateTime FechaInicio, DateTime FechaFin, int? TotalP, string Estado)> ObtenerAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, int, int, DateTime, DateTime, int?, string)>(
            "SELECT PermutaId, ExpedientePideId, ExpedienteDaId, FechaInicio, FechaFin, " +
            "  TotalLaboradosPrimero AS TotalP, Estado FROM AsistPermutas WHERE PermutaId=@id", new { id });

    /// <summary>Autoriza o rechaza una permuta pendiente.</summary>
    public static Task<int> ResolverAsync(IDbConnection db, int id, bool aprobar, string usuario, string nota, IDbTransaction? tx = null) =>
        db.ExecuteAsync(aprobar
            ? "UPDATE AsistPermutas SET Estado='AUTORIZADA', AutorizadaPor=@u, AutorizadaEn=dbo.AsistFechaHoraServidor() WHERE PermutaId=@id"
            : "UPDATE AsistPermutas SET Estado='RECHAZADA', AutorizadaPor=@u, RechazadaPor=@u, RechazadaEn=dbo.AsistFechaHoraServidor(), MotivoRechazo=@n WHERE PermutaId=@id",
            new { id, u = usuario, n = nota }, transaction: tx);

    /// <summary>Cancela una permuta ya autorizada y revierte los cambios de turno que se aplicaron por ella.</summary>
    public static async Task CancelarAsync(IDbConnection db, IDbTransaction? tx, int id, string usuario, string nota)
    {
        // Marks the swap cancelled with the time from dbo.AsistFechaHoraServidor, the acting user
        // and the note, selecting the row by id alone.
        const string SQL =
            "UPDATE AsistPermutas SET Estado='CANCELADA', CanceladaPor=@u, CanceladaEn=dbo.AsistFechaHoraServidor(), MotivoCancelacion=@n WHERE PermutaId=@id";
        await db.ExecuteAsync(SQL, new { id, u = usuario, n = nota }, tx);

        // Updates only AsistCambiosTurno rows on the swap's stored days whose TurnoAPrimeroId
        // still equals that day's TurnoIdDePermutaA and whose CambioId has no row in
        // AsistencaRevisionIncidenciaObservacion; all other rows are left unchanged.
        const string REVIERTE =
            "UPDATE E SET TurnoAPrimeroId=X.TurnoIdOriginalA FROM AsistCambiosTurno E INNER JOIN AsistPermutaDias X " +
            "  ON X.PermutaId=@id AND X.Fecha=E.Fecha WHERE E.TurnoAPrimeroId=X.TurnoIdDePermutaA " +
            "AND NOT EXISTS (SELECT 1 FROM Cig..AsistencaRevisionIncidenciaObservacion R WHERE R.AsistencaRevisionIncidenciaId=E.CambioId)";
        // Runs on the same tx as the status update, so when a transaction is given both changes
        // commit or roll back together.
        await db.ExecuteAsync(REVIERTE, new { id }, tx);
    }
}
