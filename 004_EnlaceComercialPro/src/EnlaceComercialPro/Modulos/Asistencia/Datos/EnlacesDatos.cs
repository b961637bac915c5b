/*
 * Reads and updates dbo.EnlacePresupuestado, the token links employees open to review or justify
 * their checadas. PorTokenAsync resolves a link by the hash of its token, joining the expediente
 * and the encargado's user record. MarcarUsadoAsync and LigarChecadaAsync then change that same
 * row through its Id. The two counters count links overall and, per expediente, within a recent
 * window measured on the database clock.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static class EnlacesDatos
{
    public static async Task<EnlaceChecada?> PorTokenAsync(IDbConnection db, string tokenHash)
    {
        // Las columnas opcionales solo se piden si ya existen en la base.
        var conEnfermedad = await db.ExisteColumnaAsync("dbo.EnlacePresupuestado", "OmitidosPorEnfermedad");
        var conClaveAnterior = await db.ExisteColumnaAsync("dbo.Expedientes", "ClaveAnterior");
        var conJustificadas = await db.ExisteColumnaAsync("dbo.EnlacePresupuestado", "JustificadasPorTexto");
        // Returns null when no row matches: the hash is unknown, the link is CANCELADO, the
        // expediente has _BAJA set or the encargado user is inactive. HoraLlegada is the earliest
        // checada whose date, with the time dropped, falls between FechaInicio and FechaFin, so a
        // checada at 23:50 on FechaFin still counts. It is null when there is none. Empty
        // ClaveUnica and ClaveAnterior become NULL, and NombreEncargado adds SegundoNombre only
        // when present.
        return await db.QueryFirstOrDefaultAsync<EnlaceChecada>(string.Concat(
            """
            SELECT TOP 1 e.Id, e.Token, e.ExpedienteId, e.FolioPat, e.TipoPeriodo, e.Modulo,
                   e._PrimeraQuincena AS [PrimeraQuincena], e.AnoMes,
                   e.FechaInicio, e.FechaFin, e.DiasOmitidos
            """,
            conEnfermedad ? ", e.OmitidosPorEnfermedad" : "",
            conJustificadas ? ", e.JustificadasPorTexto" : "",
            """
            , e.Estado, e.EnviadoPorUsuario,
                   IIF(Exp.ClaveUnica = '', NULL, Exp.ClaveUnica) AS [ClaveUnica]
            """,
            conClaveAnterior ? ", IIF(Exp.ClaveAnterior = '', NULL, Exp.ClaveAnterior) AS [ClaveAnterior]" : "",
            """
            , IIF(Exp._NombreEmpleado = '', 'SIN NOMBRE', Exp._NombreEmpleado) AS [NombreEmpleado],
                   IIF(COALESCE(Usr.SegundoNombre,'') = '', Usr.PrimerNombre,
                       Usr.PrimerNombre + ' ' + Usr.SegundoNombre) AS [NombreEncargado],
                   e.ToleranciaMinutos,
                   (SELECT TOP 1 c.FechaHora FROM dbo.Checada c
                    WHERE c.ExpedienteId = e.ExpedienteId
                      AND CAST(c.FechaHora AS DATE) BETWEEN e.FechaInicio AND e.FechaFin
                    ORDER BY c.FechaHora) AS [HoraLlegada],
                   e.ReevaluarAlAbrir AS [ReevaluarAlAbrir]
            FROM dbo.EnlacePresupuestado e
            JOIN dbo.Expedientes Exp ON Exp.ExpedienteId = e.ExpedienteId
            JOIN PAC1.dbo.ADMUSUARIOS Usr ON Usr.CveUsr COLLATE database_default = Exp.UsuarioEncargado
            WHERE e.TokenHash = @h AND e.Estado <> 'CANCELADO' AND
             Usr._ACTIVO=1 AND Exp._BAJA=0;
            """), new { h = tokenHash });
    }

    /// <summary>
    /// Sets USADO whatever the current state, even CANCELADO. It returns the rows changed, which is
    /// 0 for an unknown id.
    /// </summary>
    public static Task<int> MarcarUsadoAsync(IDbConnection db, int id)
        => db.ExecuteAsync("UPDATE dbo.EnlacePresupuestado SET Estado = 'USADO' WHERE Id = @id;",
            new { id });

    /// <summary>
    /// Cuenta los enlaces vigentes de expedientes activos con encargado activo.
    /// </summary>
    public static Task<int> RecordatoriosHoyAsync(IDbConnection db)
        => db.ExecuteScalarAsync<int>("""
            SELECT COUNT(1)
            FROM dbo.EnlacePresupuestado e
            INNER JOIN dbo.Expedientes Exps ON e.ExpedienteId = Exps.ExpedienteId
                INNER JOIN PAC1.dbo.ADMUSUARIOS u ON u.CveUsr COLLATE database_default = Exps.UsuarioEncargado
            WHERE u._ACTIVO = 1 AND Exps._BAJA = 0 AND e.Estado NOT LIKE 'CANCELADO';
            """);

    /// <summary>
    /// Cuenta los enlaces del expediente creados en los últimos minutos indicados.
    /// </summary>
    public static Task<int> RecientesAsync(IDbConnection db, int expedienteId, int minutos)
        => db.ExecuteScalarAsync<int>("""
            SELECT COUNT(1)
            FROM dbo.EnlacePresupuestado
            WHERE ExpedienteId = @expedienteId
              AND CreadoEn >= DATEADD(MINUTE, -@minutos, GETDATE());
            """, new { expedienteId, minutos });

    /// <summary>
    /// Overwrites any ChecadaId already stored on the link. The plain Task return exposes no
    /// affected-row count, so callers can't see whether enlaceId matched a row.
    /// </summary>
    public static Task LigarChecadaAsync(IDbConnection db, int enlaceId, long checadaId)
        => db.ExecuteAsync("UPDATE dbo.EnlacePresupuestado SET ChecadaId = @id WHERE Id = @eid;",
            new { id = checadaId, eid = enlaceId });
}
