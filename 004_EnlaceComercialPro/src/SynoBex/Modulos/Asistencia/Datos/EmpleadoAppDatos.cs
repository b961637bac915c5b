/*
 * Reads leave and incident requests from the expediente detail table, joined to the expediente
 * table to filter by the user stored in e.c06; a null user drops that filter. SolicitudesAsync and
 * PendientesAsync share the same status rules, so a change to one CASE has to be mirrored in the
 * other. TieneTipoEnDiaAsync separately checks whether a record of a given type overlaps a
 * calendar day.
 */
using System.Data;
using Dapper;

namespace SynoBex.Modulos.Asistencia.Datos;

/// <summary>
/// Acceso a datos de la app del colaborador (/app). ADO.NET con Dapper sobre IDbConnection.
/// </summary>
public static class EmpleadoAppDatos
{
    /// <summary>
    /// ¿Existe un documento de ese tipo para ese día? (justificante que cubre una ausencia).
    /// </summary>
    public static async Task<bool> TieneTipoEnDiaAsync(IDbConnection db, int expedienteId, DateTime dia, string tipo)
    {
        // Overlap test: the record starts before the next midnight (i01 < d1) and ends no
        // earlier than this midnight (c03 >= d0). The upper bound is exclusive, so a record starting
        // exactly at the next midnight does not count.
        const string sql = """
                           SELECT COUNT(*) FROM MIC!01_Detalle_Expediente
                           WHERE c01 = @tipo AND c02 = @exp AND i01 < @d1 AND c03 >= @d0
                           """;
        // Taking dia.Date drops the time of day: D at 15:30 gives d0 = D 00:00 and d1 = D+1 00:00.
        var n = await db.ExecuteScalarAsync<int>(sql, new { exp = expedienteId, tipo, d0 = dia.Date, d1 = dia.Date.AddDays(1) });
        return n > 0;
    }

    /// <summary>Proyección de una solicitud de permiso/ausencia/vacaciones (tabla MIC!01_Detalle_Expediente).</summary>
    public sealed class Solicitud
    {
        public long Id { get; set; }
        public string Tipo { get; set; } = "";
        public DateTime Desde { get; set; }
        public DateTime? Hasta { get; set; }
        public string Estado { get; set; } = "";
        public string? Motivo { get; set; }
        public string? Nota { get; set; }
        public DateTime Fecha { get; set; }
        public bool ConDocumento { get; set; }
        /// <summary>
        /// Set to the literal 'expediente' or 'incidencia', which tells which branch of the union
        /// produced the row.
        /// </summary>
        public string Clase { get; set; } = "";
        public string? SolicitadoPor { get; set; }
    }

    /// <summary>Solicitudes del usuario desde una fecha.</summary>
    public static async Task<List<Solicitud>> SolicitudesAsync(IDbConnection db, int expedienteId, string? usuario, DateTime desde)
    {
        const string sql = """
                           SELECT Id, Tipo, Desde, Hasta, Estado, Motivo, Nota, Fecha, ConDocumento, Clase, SolicitadoPor FROM (
                               SELECT d.API AS Id, d.c01 AS Tipo, d.c03 AS Desde, d.c02 AS Hasta,
                                      CASE WHEN d.c12 = 'Pendiente' THEN 'Pendiente'
                                           WHEN d.c08 = 'TODOS' THEN 'Aprobada' ELSE 'Rechazada' END AS Estado,
                                      d.c13 AS Motivo, d.c11 AS Nota, d.D01 AS Fecha,
                                      CONVERT(BIT, CASE WHEN d.c05 IS NULL THEN 0 ELSE 1 END) AS ConDocumento,
                                      'expediente' AS Clase, d.c17 AS SolicitadoPor
                               FROM MIC!01_Detalle_Expediente d
                               JOIN MIC!00_TExpediente e ON e.API = d.c02
                               WHERE d.c01 IN ('PERMISO','AUSENCIA','VACACIONES','INCAPACIDAD','BAJA') AND d.D01 >= @desde
                                 AND (@u IS NULL OR e.c06 = @u)
                               UNION ALL
                               SELECT d.API, d.c01, d.c03, d.c02,
                                      CASE WHEN d.c12 = 'Pendiente' THEN 'Pendiente'
                                           WHEN h.C02 IN ('VALIDADO_AUTO','VALIDADO_WEBCAM') OR h.D06 IN ('VALIDADO_AUTO','VALIDADO_WEBCAM') THEN 'Aprobada'
                                           WHEN h.D06 IN ('ADMIN_APROBADA','ADMIN_RECHAZADA') THEN h.D06 ELSE 'Rechazada' END,
                                      d.c13, d.c11, d.D01,
                                      CONVERT(BIT, CASE WHEN d.c05 IS NULL THEN 0 ELSE 1 END),
                                      'incidencia', d.c17
                               FROM MIC!01_Detalle_Expediente d
                               JOIN MIC!00_TExpediente e ON e.API = d.c02
                               LEFT JOIN MIC!00_THorarios h ON h.API = d.api
                               WHERE d.c01 = 'INCIDENCIA' AND d.D01 >= @desde
                                 AND (@u IS NULL OR e.c06 = @u)
                           ) x ORDER BY Fecha DESC
                           """;
        var rows = await db.QueryAsync<Solicitud>(sql, new { exp = expedienteId, u = usuario, desde });
        return rows.ToList();
    }

    /// <summary>Solicitudes pendientes de revisar del usuario.</summary>
    public static async Task<int> PendientesAsync(IDbConnection db, int expedienteId, string? usuario)
    {
        // Counts with the same status rules but no date cut-off, so pending requests of any age
        // are included.
        const string sql = """
                           SELECT COUNT(*) FROM (
                               SELECT d.c12 AS Estado FROM MIC!01_Detalle_Expediente d
                               JOIN MIC!00_TExpediente e ON e.API = d.c02
                               WHERE d.c01 IN ('PERMISO','AUSENCIA','VACACIONES','INCAPACIDAD','BAJA')
                                 AND (@u IS NULL OR e.c06 = @u)
                               UNION ALL
                               SELECT CASE WHEN d.c12 = 'Pendiente' THEN 'Pendiente'
                                           WHEN h.C02 IN ('VALIDADO_AUTO','VALIDADO_WEBCAM') OR h.D06 IN ('VALIDADO_AUTO','VALIDADO_WEBCAM') THEN 'Aprobada'
                                           WHEN h.D06 IN ('ADMIN_APROBADA','ADMIN_RECHAZADA') THEN h.D06 ELSE 'Rechazada' END AS Estado
                               FROM MIC!01_Detalle_Expediente d
                               JOIN MIC!00_TExpediente e ON e.API = d.c02
                               LEFT JOIN MIC!00_THorarios h ON h.API = d.api
                               WHERE d.c01 = 'INCIDENCIA' AND (@u IS NULL OR e.c06 = @u)
                           ) x WHERE Estado = 'Pendiente'
                           """;
        return await db.ExecuteScalarAsync<int>(sql, new { exp = expedienteId, u = usuario });
    }
}
