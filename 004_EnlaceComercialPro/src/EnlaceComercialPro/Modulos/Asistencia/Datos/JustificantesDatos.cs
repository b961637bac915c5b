/*
 * Reads and writes AS_Justificantes rows, and per-day decisions in AS_FaltantesDecision, through
 * Dapper on a connection the caller supplies, one command per method with no transaction, so the
 * caller owns the connection's lifetime and any atomicity across calls. Status is kept as text
 * ('Solicitado', 'Enviado', 'Autorizado', 'Aprobado', 'Rechazado', 'Cancelado'), and each query
 * filters on the exact strings it needs. DecisionesAsync checks that the decisions table exists
 * before reading it, while the writers assume it does, so TablaDecisionesAsync must run before
 * them. Cancelling reads the row's card data first, then one UPDATE sets the state and clears the
 * card link together.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Stateless helpers; every method takes the open connection as its first argument.
/// </summary>
public static class JustificantesDatos
{
    /// <summary>
    /// Returns true when the AS_Justificantes table exists, whatever number of rows it holds.
    /// </summary>
    public static async Task<bool> TablasAsync(IDbConnection db)
    {
        var n = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.AS_Justificantes') IS NULL THEN 0 ELSE 1 END");
        return (n ?? 0) == 1;
    }

    /// <summary>
    /// Uses a range-overlap test, not containment: with a range of days 5–10, a justification for
    /// days 3–7 is returned and one for days 1–2 is not.
    /// </summary>
    public static async Task<List<JustRow>> VigentesAsync(IDbConnection db, DateTime desde, DateTime hasta)
    {
        // Only rows whose state is exactly 'Autorizado' are matched; rows in any other state are
        // excluded.
        var lista = await db.QueryAsync<JustRow>(
            "SELECT JustificanteID, ExpedienteID, Tipo, FechaInicio, FechaFin, Folio, Motivo, Estado, CentroID " +
            "FROM AS_Justificantes " +
            "WHERE Activo = 1 AND Estado = 'Autorizado' AND FechaFin >= @desde AND FechaInicio <= @hasta " +
            "ORDER BY FechaInicio",
            new { desde, hasta });
        return lista.ToList();
    }
    /// <summary>
    /// Returns an empty list instead of failing when the table has not yet been created.
    /// </summary>
    public static async Task<List<(int ExpedienteID, DateTime Dia, string Decision)>> DecisionesAsync(IDbConnection db, DateTime desde, DateTime hasta)
    {
        // OBJECT_ID yields NULL for a missing table, which the CASE maps to 0.
        var existe = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.AS_FaltantesDecision') IS NULL THEN 0 ELSE 1 END");
        if ((existe ?? 0) != 1) return new List<(int, DateTime, string)>();
        // CONVERT(date, Dia) drops any time part, and BETWEEN includes both ends of the range.
        var lista = await db.QueryAsync<(int ExpedienteID, DateTime Dia, string Decision)>(
            "SELECT ExpedienteID, CONVERT(date,Dia) AS Dia, Decision FROM AS_FaltantesDecision " +
            "WHERE Dia BETWEEN @desde AND @hasta", new { desde, hasta });
        return lista.ToList();
    }

    /// <summary>
    /// Rows come back as dynamic objects boxed into List&lt;object&gt;; the anonymous property
    /// names d0, d1 and estado become the parameter names passed to AS_Justificante_LeerTodo.
    /// </summary>
    public static async Task<List<object>> ListaAsync(IDbConnection db, DateTime d0, DateTime d1, string estado)
    {
        var lista = await db.QueryAsync("AS_Justificante_LeerTodo", new { d0, d1, estado });
        return lista.ToList();
    }

    // Justificantes pendientes vigentes en un período, opcionalmente filtrados por centro.
    public static Task<IEnumerable<(int JustificanteID, int ExpedienteID, string Tipo,
        DateTime FechaInicio, DateTime FechaFin, string? Folio, string Motivo,
        string? DocRel, string? DocContentType, int? CentroID)>>
        PendientesPeriodoAsync(IDbConnection db, DateTime ini, DateTime fin, int? centro) =>
        db.QueryAsync<(int, int, string, DateTime, DateTime, string?, string, string?, string?, int?)>(@"
SELECT JustificanteID, ExpedienteID, Tipo, FechaInicio, FechaFin, Folio, Motivo, DocRel, DocContentType, CentroID
FROM AS_Justificantes
WHERE Activo=1 AND Estado IN ('Solicitado','Enviado') AND FechaFin>=@ini AND FechaInicio<=@fin
  AND (@c IS NULL OR CentroID=@c)
ORDER BY FechaInicio;", new { ini, fin, c = centro });

    /// <summary>
    /// Counts 'Aprobado' rows only. Converting both sides to date ignores times, so a justification
    /// ending at 10:00 on a day still covers that day when f is 18:00 on it.
    /// </summary>
    public static async Task<bool> CubreDiaAsync(IDbConnection db, int expedienteId, DateTime f)
    {
        var n = await db.ExecuteScalarAsync<int>(@"
SELECT COUNT(*) FROM AS_Justificantes
WHERE ExpedienteID=@id AND Activo=1 AND Estado='Aprobado'
  AND CONVERT(date,FechaInicio)<=CONVERT(date,@f) AND CONVERT(date,FechaFin)>=CONVERT(date,@f);",
            new { id = expedienteId, f });
        return n > 0;
    }

    // ---------- Decisiones de "Faltantes" persistidas ----------

    /// <summary>Crea AS_FaltantesDecision si no existe (DDL manual idempotente).</summary>
    public static Task<bool> TablaDecisionesAsync(IDbConnection db) => db.EnsureTableAsync(@"
IF OBJECT_ID('dbo.AS_FaltantesDecision') IS NULL
BEGIN
    CREATE TABLE dbo.AS_FaltantesDecision(
        ID INT IDENTITY(1,1) PRIMARY KEY,
        ExpedienteID INT NOT NULL,
        Dia DATE NOT NULL,
        Decision NVARCHAR(16) NOT NULL,
        TipoJustificante NVARCHAR(40) NULL,
        UpdatedAt DATETIME2 NOT NULL DEFAULT SYSUTCDATETIME(),
        UpdatedBy NVARCHAR(128) NULL,
        CONSTRAINT UQ_FaltanteDecision UNIQUE (ExpedienteID, Dia)
    );
END;");

    /// <summary>Quita la decisión de un día (la deja sin decisión).</summary>
    public static Task QuitarDecisionAsync(IDbConnection db, int expedienteId, DateTime f) =>
        db.ExecuteAsync("DELETE FROM AS_FaltantesDecision WHERE ExpedienteID=@e AND Dia=@f",
            new { e = expedienteId, f });

    /// <summary>Guarda/actualiza la decisión de un día (UPSERT).</summary>
    public static Task GuardarDecisionAsync(IDbConnection db, int expedienteId, DateTime f, string decision, string tipo, string usuario) =>
        db.ExecuteAsync(@"
MERGE dbo.AS_FaltantesDecision AS t
USING (SELECT @e AS ExpedienteID, @f AS Dia) AS s
   ON t.ExpedienteID = s.ExpedienteID AND t.Dia = s.Dia
WHEN MATCHED THEN UPDATE SET Decision=@dec, TipoJustificante=@tipo, UpdatedAt=SYSUTCDATETIME(), UpdatedBy=@u
WHEN NOT MATCHED THEN INSERT (ExpedienteID, Dia, Decision, TipoJustificante, UpdatedBy)
     VALUES (@e, @f, @dec, @tipo, @u);",
            new { e = expedienteId, f, dec = decision, tipo, u = usuario });

    /// <summary>
    /// Passes usuario, resueltoPor and fechaResolucion as parameters named u, res and fres, and
    /// returns the scalar the command yields, converted to int.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, int exp, string tipo, DateTime ini, DateTime fin,
        string? folio, string? motivo, string estado, int? centro, string? usuario,
        string? resueltoPor, DateTime? fechaResolucion) =>
        db.ExecuteScalarAsync<int>("AS_Justificante_Insertar", new
        {
            exp, tipo, ini, fin, folio, motivo,
            estado, centro, u = usuario, res = resueltoPor, fres = fechaResolucion
        });

    /// <summary>
    /// Matches by id only, with no Activo filter; an unknown id updates no row and raises no error.
    /// </summary>
    public static Task PonerDocumentoAsync(IDbConnection db, int id, string rel, string ct) =>
        db.ExecuteAsync("UPDATE AS_Justificantes SET DocRel=@rel, DocContentType=@ct WHERE JustificanteID=@id",
            new { rel, ct, id });

    /// <summary>
    /// Yields null when no row has the id, and inactive rows are returned as well.
    /// </summary>
    public static Task<JustRow?> ObtenerAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<JustRow>(
            "SELECT JustificanteID, ExpedienteID, Tipo, FechaInicio, FechaFin, Folio, Motivo, DocRel, DocContentType, Estado, CentroID " +
            "FROM AS_Justificantes WHERE JustificanteID=@id", new { id });

    /// <summary>
    /// The flag picks 'Aprobado' or 'Rechazado', and the resolution time is the server's UTC clock.
    /// A null nota overwrites any earlier NotaResolucion with NULL.
    /// </summary>
    public static Task ResolverAsync(IDbConnection db, int id, bool aprobar, string usuario, string? nota) => db.ExecuteAsync(
        "UPDATE AS_Justificantes SET Estado=@e, AprobadoPor=@u, FechaResolucion=SYSUTCDATETIME(), NotaResolucion=@n WHERE JustificanteID=@id",
        new { id, e = aprobar ? "Aprobado" : "Rechazado", u = usuario, n = nota });

    // Datos necesarios para cancelar: expediente, estado, tarjeta y rango.
    public static Task<(int ExpedienteID, string Estado, int? TarjetaID, string? Salida, DateTime FechaInicio, DateTime FechaFin)> ParaCancelarAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, string, int?, string?, DateTime, DateTime)>(
            "SELECT ExpedienteID, Estado, TarjetaID, TarjetaSalida, FechaInicio, FechaFin FROM AS_Justificantes WHERE JustificanteID=@id", new { id });

    /// <summary>
    /// Same existence test as in DecisionesAsync, here for AS_ChecadasTarjeta; a null scalar counts
    /// as absent.
    /// </summary>
    public static async Task<bool> TieneTarjetaBritevexAsync(IDbConnection db)
    {
        var n = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.AS_ChecadasTarjeta') IS NULL THEN 0 ELSE 1 END");
        return (n ?? 0) == 1;
    }

    // Tarjeta ligada al justificante: (TarjetaID, Salida, GranjaOficina).
    public static Task<(int? TarjetaID, string? Salida, bool? GranjaOficina)> TarjetaAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int?, string?, bool?)>(@"
SELECT t.TarjetaID,
       CONVERT(varchar(19), t.Salida, 126) AS Salida,
       COALESCE(g.ComidaGratis, o.ComidaGratis) AS GranjaOficina
FROM AS_Justificantes j
LEFT JOIN dbo.AS_ChecadasTarjeta t ON t.TarjetaID = j.TarjetaID
LEFT JOIN dbo.AS_Centros g ON g.CentroID = t.GranjaID AND ISNULL(g.Activa,1)=1
LEFT JOIN dbo.AS_Centros o ON o.CentroID = t.UbicacionID AND ISNULL(o.Activa,1)=1
WHERE j.JustificanteID = @id", new { id });

    /// <summary>
    /// Clears both card columns together, so a card id is never left without its TarjetaSalida or
    /// the reverse.
    /// </summary>
    public static Task QuitarTarjetaAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("UPDATE AS_Justificantes SET TarjetaID=NULL, TarjetaSalida=NULL WHERE JustificanteID=@id", new { id });

    // Marcar Cancelado + quedar sin tarjeta, en una sola operación.
    public static Task CancelarAsync(IDbConnection db, int id, string usuario, string? nota) => db.ExecuteAsync(@"
UPDATE AS_Justificantes SET Estado='Cancelado', TarjetaID=NULL, TarjetaSalida=NULL,
       CanceladoPor=@u, FechaCancelacion=SYSUTCDATETIME(),
       NotaCancelacion=COALESCE(@n, NotaCancelacion)
WHERE JustificanteID=@id", new { id, u = usuario, n = nota });

    /// <summary>
    /// With no matching row the result is the default tuple (null, null, 0), so a missing id looks
    /// the same as an inactive one.
    /// </summary>
    public static Task<(string? Rel, string? Ct, int Activo)> DocumentoAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string?, string?, int)>(
            "SELECT DocRel, DocContentType, Activo FROM AS_Justificantes WHERE JustificanteID=@id", new { id });
}
