/*
 * Reads and writes the employee-to-site assignment table, where each row links an employee record
 * to either a work centre or a catalogue location, with optional Desde and Hasta dates. Every read
 * first checks that the attendance location tables exist and returns an empty or negative result
 * when they do not; the insert and delete methods skip that check. The list reads share one SELECT
 * that joins both catalogues and merges their columns. SitiosAsync puts the main centre in front
 * of those rows to build the sites a check-in may match. Callers supply the connection and own it.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// ECP_AsistEmpleadoLugar como ASIGNACION literal y desde vigencia para el empleado.
///
/// Cuelgas el empleado a un SITIO sin importar si es un punto del catalogo
/// central (ECP_AsistLugar) o un centro de trabajo (ECP_CentroTrabajo).
/// </summary>
public static class EmpleadoLugaresDatos
{
    /// <summary>
    /// One assignment row merged with the catalogue row it points to. When CentroTrabajoId is set,
    /// the name, coordinates, radius and Activo come from the work centre; otherwise they come from
    /// the location.
    /// </summary>
    public sealed class Asignacion
    {
        public int Id { get; set; }
        public int ExpedienteId { get; set; }
        public int? CentroTrabajoId { get; set; }
        public int? LugarId { get; set; }
        public string? Nombre { get; set; }
        public string? Tipo { get; set; }      // CENTRO o el tipo del lugar
        public bool Activo { get; set; }
        public decimal? Latitud { get; set; }
        public decimal? Longitud { get; set; }
        public int? RadioM { get; set; }
        /// <summary>
        /// Only a work centre can set this, so location rows always get false.
        /// </summary>
        public bool SinPrecision { get; set; }
        public DateTime? Desde { get; set; }
        public DateTime? Hasta { get; set; }
        public string? Usuario { get; set; }
    }

    /// <summary>
    /// In each COALESCE the centre value wins over the location value. If neither join matches,
    /// Activo becomes 0 and Nombre is null. The trailing space lets callers append a WHERE clause
    /// directly.
    /// </summary>
    private const string SelectBase = @"
            SELECT a.Id, a.ExpedienteId, a.CentroTrabajoId, a.LugarId, COALESCE(c.Nombre, l.Nombre) AS Nombre,
                   CASE WHEN a.CentroTrabajoId IS NOT NULL THEN 'CENTRO' ELSE l.Tipo END AS Tipo,
                   CAST(COALESCE(c.Activo, l.Activo, 0) AS bit) AS Activo,
                   COALESCE(c.Latitud, l.Latitud) AS Latitud, COALESCE(c.Longitud, l.Longitud) AS Longitud, COALESCE(c.RadioM, l.RadioM) AS RadioM,
                   CAST(ISNULL(c.GpsSinPrecision, 0) AS bit) AS SinPrecision, a.Desde, a.Hasta, a.Usuario
            FROM ECP_AsistEmpleadoLugar a
            LEFT JOIN ECP_CentroTrabajo c ON c.Id = a.CentroTrabajoId
            LEFT JOIN ECP_AsistLugar l ON l.Id = a.LugarId ";

    /// <summary>
    /// The read methods share this existence check; the write methods do not call it.
    /// </summary>
    public static Task<bool> TablaAsync(IDbConnection db) =>
        db.ExisteObjetoAsync("dbo.ECP_AsistEmpleadoLugar");

    /// <summary>
    /// Returns a new connection that has not been opened, which the caller must dispose.
    /// </summary>
    public static SqlConnection Conexion(string cs) => new SqlConnection(cs);

    /// <summary>
    /// Todas las asignaciones de un empleado (centros de trabajo y puntos de lugar),
    /// sin filtrar por vigencia.
    /// </summary>
    public static async Task<List<Asignacion>> DeAsync(
        IDbConnection db, int expedienteId)
    {
        // A missing table gives an empty list instead of a query error, so SitiosAsync then
        // returns only the main centre.
        if (!await TablaAsync(db)) return new List<Asignacion>();
        var lista = await db.QueryAsync<Asignacion>($@"{SelectBase}
            WHERE a.ExpedienteId = @expedienteId",
            new { expedienteId });
        return lista.ToList();
    }

    /// <summary>Sólo asignaciones vigentes pero SIN centro principal del expediente.</summary>
    public static async Task<List<Asignacion>> VigentesTodosAsync(IDbConnection db, DateTime hoy)
    {
        if (!await TablaAsync(db)) return new();
        // Filters only by date, not by employee, so rows for every expediente come back. Both
        // bounds are inclusive, so a Hasta equal to hoy still counts.
        var lista = await db.QueryAsync<Asignacion>($@"{SelectBase}
            WHERE (a.Desde IS NULL OR a.Desde <= @hoy) AND (a.Hasta IS NULL OR a.Hasta >= @hoy)",
            new { hoy = hoy.Date });
        return lista.ToList();
    }

    /// <summary>
    /// Construye la lista de sitios PERMITIDOS para un empleado: centro principal
    /// del expediente + cada asignación activa.</summary>
    public static async Task<List<Modulos.Asistencia.Servicios.UbicacionChecada.Sitio>> SitiosAsync(
        IDbConnection db, int expedienteId, int? centroPrincipalId, string? centroPrincipal,
        decimal? lat, decimal? lng, int? radioM, bool sinPrecision)
    {
        // The main centre comes from the arguments, not from the table, so it is listed first even
        // when the employee has no assignment rows.
        var sitios = new List<Modulos.Asistencia.Servicios.UbicacionChecada.Sitio>();
        if (centroPrincipalId != null)
            sitios.Add(new Modulos.Asistencia.Servicios.UbicacionChecada.Sitio(
                "PRINCIPAL", centroPrincipalId.Value, centroPrincipal ?? "(Sede principal)",
                (double?)lat, (double?)lng, radioM, sinPrecision));
        // No date filter is applied here. Desde and Hasta are copied into each Sitio, and only the
        // catalogue Activo flag drops rows.
        var asig = await DeAsync(db, expedienteId);
        foreach (var a in asig)
        {
            if (!a.Activo) continue;
            // Avoids listing the main centre twice. For example, main centre 7 plus an assignment
            // to centre 7 gives a single PRINCIPAL site.
            if (a.CentroTrabajoId != null && a.CentroTrabajoId == centroPrincipalId) continue; // ya agregado
            sitios.Add(new Modulos.Asistencia.Servicios.UbicacionChecada.Sitio(
                a.CentroTrabajoId != null ? "ASIGNADO" : "LUGAR",
                a.CentroTrabajoId ?? a.LugarId ?? 0,
                a.Nombre ?? "",
                (double?)a.Latitud, (double?)a.Longitud, a.RadioM, a.SinPrecision,
                a.Desde, a.Hasta));
        }
        return sitios;
    }

    /// <summary>True si el centro está PERMITIDO ese día para el empleado.
    /// "Permitido ese día" = alguna asignación cubre el centro para esa fecha
    /// (con Desde o Hasta NULL como ventana abierta).
    /// </summary>
    public static async Task<bool> CentroPermitidoAsync(IDbConnection db, int expedienteId, int centroId, DateTime dia)
    {
        // Sin tabla no hay asignaciones: no permitido
        if (!await TablaAsync(db)) return false;
        // Counts the employee's centre assignments for centroId that are in force on dia.
        // A null Desde or Hasta counts as an open bound.
        const string sql = @"
            SELECT COUNT(*) FROM ECP_AsistEmpleadoLugar
             WHERE ExpedienteId = @expedienteId
               AND (
                     (CentroTrabajoId = @centroId
                        AND (Desde IS NULL OR Desde <= @dia)
                        AND (Hasta IS NULL OR Hasta >= @dia)))";
        // dia.Date drops the time part, so the inclusive comparisons cover whole days.
        var n = await db.ExecuteScalarAsync<int>(sql, new { expedienteId, centroId, dia = dia.Date });
        return n > 0;
    }

    /// <summary>
    /// Stores both dates cut to the day and returns the new row's identity, read in the same batch
    /// through SCOPE_IDENTITY.
    /// </summary>
    public static Task<int> AgregarAsync(IDbConnection db, int expedienteId, int? centroId,
        int? lugarId, DateTime? desde, DateTime? hasta, string? usuario) =>
        db.ExecuteScalarAsync<int>(@"INSERT INTO ECP_AsistEmpleadoLugar
              (ExpedienteId, CentroTrabajoId, LugarId, Desde, Hasta, Usuario)
            VALUES (@expedienteId, @centroId, @lugarId, @desde, @hasta, @usuario);
            SELECT CAST(SCOPE_IDENTITY() AS int);",
            new { expedienteId, centroId, lugarId, desde = desde?.Date, hasta = hasta?.Date , usuario });

    /// <summary>
    /// Returns null when no row has that id.
    /// </summary>
    public static Task<Asignacion?> PorIdAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<Asignacion>(
            $"{SelectBase} WHERE a.Id = @id", new { id });

    /// <summary>
    /// Returns the number of rows deleted, which is 0 when the id does not exist.
    /// </summary>
    public static Task<int> QuitarAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("DELETE FROM ECP_AsistEmpleadoLugar WHERE Id = @id", new { id });

    /// <summary>
    /// When centroId is set, deletes the employee's rows for that centre and ignores lugarId. When
    /// centroId is null, deletes the employee's rows whose LugarId equals lugarId.
    /// </summary>
    public static Task<int> QuitarDeAsync(IDbConnection db, int expedienteId, int? centroId, int? lugarId) =>
        db.ExecuteAsync(@"DELETE FROM ECP_AsistEmpleadoLugar
             WHERE ExpedienteId = @expedienteId
               AND (CentroTrabajoId = @centroId OR (@centroId IS NULL AND LugarId = @lugarId))",
            new { expedienteId, centroId, lugarId });
}
