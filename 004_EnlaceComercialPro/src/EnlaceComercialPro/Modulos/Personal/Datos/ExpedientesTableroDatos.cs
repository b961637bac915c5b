/*
 * Reads the staff records dashboard data with Dapper over a connection the caller supplies.
 * EsquemaAsync runs first, and its flags tell Sql which optional columns exist. FilasAsync and
 * FilaAsync then query only the columns that are present and fill the rest with NULL or 0. The
 * other queries take a record Id and return rows sorted newest first.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class ExpedientesTableroDatos
{
    /// <summary>
    /// COL_LENGTH gives NULL for a missing column, and OBJECT_ID with 'U' gives NULL for a missing
    /// user table, so each flag is 1 only when that piece exists; the single row maps onto
    /// EsquemaExpedientes by alias.
    /// </summary>
    public static Task<EsquemaExpedientes> EsquemaAsync(IDbConnection db) =>
        db.QueryFirstAsync<EsquemaExpedientes>(
            @"SELECT
  CAST(CASE WHEN COL_LENGTH('Expedientes','Codigo')           IS NULL THEN 0 ELSE 1 END AS BIT) AS Codigo,
  CAST(CASE WHEN COL_LENGTH('Expedientes','NombreCentro')     IS NULL THEN 0 ELSE 1 END AS BIT) AS Centros,
  CAST(CASE WHEN COL_LENGTH('Expedientes','TurnoDescripcion') IS NULL THEN 0 ELSE 1 END AS BIT) AS Turnos,
  CAST(CASE WHEN COL_LENGTH('Expedientes','FechaSincro')      IS NULL THEN 0 ELSE 1 END AS BIT) AS Sinc,
  CAST(CASE WHEN OBJECT_ID(N'dbo.SolicitudesExpediente','U')  IS NULL THEN 0 ELSE 1 END AS BIT) AS Solicitudes");

    /// <summary>SELECT del Expedientes con equivalentes nulos/0 en lo que falta. uno=true: por Id.</summary>
    private static string Sql(EsquemaExpedientes s, bool uno)
    {
        string cod = s.Codigo ? "Codigo" : "NULL AS Codigo";
        string ctr = s.Centros ? "NombreCentro" : "NULL AS NombreCentro";
        // The shift name needs the Turnos flag, and TurnoDescripcion is only tried first when
        // Centros is also set; otherwise the name is just TurnoId as text.
        string tur = s.Turnos ? (s.Centros ? "COALESCE(TurnoDescripcion,CONVERT(nvarchar(10),TurnoId))"
                                           : "CONVERT(nvarchar(10),TurnoId)") + " AS NombreTurno"
                              : "NULL AS NombreTurno";
        string sin = s.Sinc ? "FechaSincro" : "NULL AS FechaSincro";
        string sol = s.Solicitudes ? "SolDx" : "0 AS SolDx";
        // grp feeds the TurnoGrupo COALESCE; with no optional columns it becomes
        // COALESCE(CONVERT(nvarchar(300),TurnoId), N''), so the group is TurnoId as text or an
        // empty string.
        string grp = (s.Centros ? "NombreCentro, " : "") + (s.Turnos ? "TurnoDescripcion, " : "") +
                     (s.Turnos && s.Centros ? "CONVERT(nvarchar(300),TurnoId), " : "");
        // The list form adds DISTINCT and orders by Id, while the single form filters on @Id
        // instead.
        return $@"SELECT{(uno ? "" : " DISTINCT")} Id, Origen, {cod}, Institucion, {ctr}, TurnoId, {tur}, {sin}, {sol},
       COALESCE({grp}CONVERT(nvarchar(300),TurnoId), N'') AS TurnoGrupo
FROM Expedientes{(uno ? " WHERE Id=@Id" : " ORDER BY Id")}";
    }

    /// <summary>
    /// Dapper's commandTimeout is in seconds, so the full list may run for up to 200 seconds.
    /// </summary>
    public static async Task<List<ExpedienteFila>> FilasAsync(IDbConnection db, EsquemaExpedientes s) =>
        (await db.QueryAsync<ExpedienteFila>(Sql(s, uno: false), commandTimeout: 200)).ToList();

    /// <summary>
    /// Returns null when no row has that Id.
    /// </summary>
    public static Task<ExpedienteFila?> FilaAsync(IDbConnection db, EsquemaExpedientes s, int id) =>
        db.QueryFirstOrDefaultAsync<ExpedienteFila>(Sql(s, uno: true), new { id });

    /// <summary>
    /// Current rows from Humanos and history rows from HumanosH are combined; Humanos has no
    /// schedule number, so a NULL cast to int keeps the UNION columns aligned, and the ORDER BY
    /// sorts the combined result.
    /// </summary>
    public static async Task<List<PeriodoCentroExp>> PeriodosAsync(IDbConnection db, int id) =>
        (await db.QueryAsync<PeriodoCentroExp>(@"
SELECT h.PerioYear, h.PerioMes, h.PerioQna, h.[Centro de trabajo] AS Centro,
       h.Empadrona AS IdDX, h.Departamento AS Area, CAST(NULL AS int) AS NumHorario, h.Depto AS Dept
FROM dbo.Humanos h
WHERE h.PerioDX = @Id
UNION ALL
SELECT hh.PerioYear, hh.PerioMes, hh.PerioQna, hh.[Centro de trabajo],
       hh.Empadrona, hh.Departamento, hh.NumeroH, hh.Depto
FROM dbo.HumanosH hh
WHERE hh.PerioDX = @Id
ORDER BY PerioYear DESC, PerioMes DESC, PerioQna DESC", new { id })).ToList();

    /// <summary>
    /// Only events tagged for this system are returned, and events without FechaSincro sort by
    /// their time.
    /// </summary>
    public static async Task<List<EventoSincExpediente>> EventosSincAsync(IDbConnection db, int id) =>
        (await db.QueryAsync<EventoSincExpediente>(@"
SELECT ed.time, ed.id, ed.sucursal, ed.personalnombre, ed.usunombre, ed.comentario, ed.FechaSincro
FROM dbo.eventosdx ed
WHERE ed.DX = @Id AND ed.EsteSistema = N'EnlaceComercial'
ORDER BY ISNULL(ed.FechaSincro, ed.time) DESC", new { id })).ToList();

    /// <summary>
    /// NomArchivo and TamanoBytes are null for versions with no Word content, and imported docx
    /// versions get a ' ·' suffix on the name.
    /// </summary>
    public static async Task<List<DocumentoHistoria>> DocumentosAsync(IDbConnection db, int id) =>
        (await db.QueryAsync<DocumentoHistoria>(@"
SELECT Version,
       CASE WHEN DocumentoContenidoWord IS NULL THEN NULL
            WHEN LEFT(DocumentoDireccion, 15) = N'Docx importado' THEN CONCAT(NomArchivo, N' ·')
            ELSE NomArchivo END AS NomArchivo,
       DATALENGTH(DocumentoContenidoWord) AS TamanoBytes,
       FechaSave AS Fecha
FROM dbo.Fpnpis WHERE id = @Id ORDER BY Version DESC", new { id })).ToList();
}
