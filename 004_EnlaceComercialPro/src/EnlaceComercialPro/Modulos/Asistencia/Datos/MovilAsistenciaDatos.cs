/*
 * Supplies the mobile app with an employee's data for starting a clock-in, their link data from
 * dbo.CatPrincipal and their clock-ins since a date. Each method runs a single query keyed by
 * ExpedienteId. EmpleadoInicioAsync returns null unless both the employee and the joined C100 row
 * are active, while EmpleadoEnlaceAsync applies no active filter. Names are joined with ISNULL, so
 * a missing surname leaves an empty part plus its separating space, for example "Ana López ".
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Datos que la app móvil del empleado necesita (que en la web salen del Principal):
///  los datos del empleado para checar y sus checadas.</summary>
public static class MovilAsistenciaDatos
{
    /// <summary>Datos del empleado para iniciar la checada en el móvil.</summary>
    public static Task<EmpleadoInicioApp?> EmpleadoInicioAsync(IDbConnection db, int expedienteId) =>
        db.QueryFirstOrDefaultAsync<EmpleadoInicioApp?>(@"
            SELECT a.ExpedienteId, a.EmpleadoGUID,
                   c.CentroId AS PuestoId, ISNULL(c.SueldoDiario,0) AS SueldoDiario,
                   (ISNULL(e.Nombres,'') + ' ' + ISNULL(e.ApellidoPaterno,'') + ' ' + ISNULL(e.ApellidoMaterno,'')) AS NombreCompleto
            FROM dbo.AltasIMSS_EMPLEADOS e
            JOIN dbo.AltasIMSS_C100 c ON c.GUIDC100 = e.GUIDC100 AND c.Activo = 1
            JOIN dbo.CatPrincipal a ON a.ExpedienteId = e.ExpedienteId
            WHERE e.ExpedienteId = @id AND e.Activo = 1;",
            new { id = expedienteId });

    /// <summary>Checadas del empleado desde la fecha dada, ordenadas por fecha y hora.</summary>
    public static async Task<List<ChecadaApp>> ChecadasDesdeAsync(IDbConnection db, int expedienteId, DateTime desde)
    {
        // Sorting happens in memory by ChecadaApp.FechaHora after the query, not in SQL. Entry and
        // exit times are converted to time(0), which keeps whole seconds. Rows dated exactly
        // @desde are included.
        var lista = (await db.QueryAsync<ChecadaApp>(@"
            SELECT RegEntradaId AS Id, Fecha, CONVERT(time(0), FechaHoraEntrada) AS HoraEntrada,
                   CONVERT(time(0), FechaHoraSalida) AS HoraSalida, LugarEntrada, LugarComida, LugarSalida,
                   Tolerancia, TipoCierre, Nota, EnComida, Devengada, DevengadaPagable
            FROM tcheckador.RegistroEntrada WHERE ExpedienteId = @id AND Fecha >= @desde;",
            new { id = expedienteId, desde })).OrderBy(x => x.FechaHora).ToList();
        return lista;
    }

    /// <summary>Datos de enlace del empleado para la app móvil.</summary>
    public static Task<EmpleadoEnlaceApp?> EmpleadoEnlaceAsync(IDbConnection db, int expedienteId) =>
        db.QueryFirstOrDefaultAsync<EmpleadoEnlaceApp?>(@"
            SELECT a.ExpedienteId, a.EmpleadoGUID
            FROM dbo.CatPrincipal a
            WHERE a.ExpedienteId = @id;",
            new { id = expedienteId });
}
