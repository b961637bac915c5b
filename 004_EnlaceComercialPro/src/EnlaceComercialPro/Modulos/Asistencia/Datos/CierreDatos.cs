/*
 * The closing of one employee's week: the latest current closing that overlaps the week, and that
 * employee's row of the summary stored with it (AsistenciaCierre.Resumen).
 */
using System.Data;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static class CierreDatos
{
    public static async Task<object?> CierreParaSemanaAsync(IDbConnection db, int expedienteId, DateTime desde, DateTime hasta)
    {
        var c = await db.QueryFirstOrDefaultAsync<(int Id, DateTime Del, DateTime Al, string Estatus, string? Resumen)>(
            @"SELECT TOP 1 Id, Del, Al, Estatus, Resumen FROM AsistenciaCierre
               WHERE Eliminado = 0 AND Del <= @hasta AND Al >= @desde
               ORDER BY Id DESC",
            new { desde, hasta });
        if (c.Id == 0) return null;
        AsistenciaController.Semana? semana = null;
        try { semana = JsonSerializer.Deserialize<AsistenciaController.Semana>(c.Resumen ?? ""); } catch (JsonException) { }
        return new
        {
            id = c.Id,
            desde = c.Del.ToString("yyyy-MM-dd"),
            hasta = c.Al.ToString("yyyy-MM-dd"),
            estatus = c.Estatus,
            fila = semana?.Filas.FirstOrDefault(f => f.Id == expedienteId),
        };
    }
}
