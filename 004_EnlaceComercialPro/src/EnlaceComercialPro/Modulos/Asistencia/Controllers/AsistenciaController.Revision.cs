/*
 * Members of the attendance controller that its review part (RevisionFaltas) calls and that stand in none of
 * the parts, written from their callers: today by the database clock, the accumulated-absence
 * judgement of a computed row (FaltasAcumuladas), who may file a written report, the row of the
 * review list, the signatures of a closing (FirmasDatos) and the year's holiday calendar (statutory
 * holidays as applied, the ones captured in the holiday table as pending). Where the written reports
 * are kept is not in the source (compile-only ActasSql).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private static Task<DateTime> HoyAsync(IDbConnection db) => FechaHoyAsync(db);

    private static DateTime Today() => DateTime.Today;

    /// <summary>Faltas acumuladas de la fila hasta <paramref name="ultimoDia"/>; null si no llegan a riesgo.</summary>
    private static FaltasAcumuladas.Resultado? EvaluarFaltas(FilaSemana fila, DateTime ultimoDia)
        => FaltasAcumuladas.Evaluar(FechasFalta(fila), ultimoDia);

    /// <summary>Las faltas piden acta cuando alcanzan un nivel (el indicado, o cualquiera si es null).</summary>
    private static bool RequiereActa(FaltasAcumuladas.Resultado? r, string? nivel)
        => r != null && (nivel == null || r.Nivel == nivel);

    /// <summary>Levantar actas es de quien edita la asistencia.</summary>
    private bool PuedeGuardarActa() => PuedeEditar();

    /// <summary>Última acta registrada de cada expediente de la lista.</summary>
    private static async Task<Dictionary<int, DateTime>> ActasRegistradasAsync(IDbConnection db, IEnumerable<int> ids)
    {
        var lista = ids.Distinct().ToList();
        if (lista.Count == 0 || !await ActasSql.Tabla(db)) return [];
        return (await db.QueryAsync<(int Id, DateTime Fecha)>(ActasSql.Registradas, new { ids = lista }))
            .GroupBy(x => x.Id).ToDictionary(g => g.Key, g => g.Max(x => x.Fecha));
    }

    private static object FilaRevision(FilaSemana fila, FaltasAcumuladas.Resultado r, Dictionary<int, DateTime> actas) => new
    {
        id = fila.Id,
        nombre = fila.Nombre,
        centro = fila.Centro,
        turno = fila.Turno,
        nivel = r.Nivel,
        total = r.Total,
        desde = r.Desde.ToString("yyyy-MM-dd"),
        hasta = r.Hasta.ToString("yyyy-MM-dd"),
        fechas = r.Fechas.Select(f => f.ToString("yyyy-MM-dd")),
        acta = actas.TryGetValue(fila.Id, out var a) ? a.ToString("yyyy-MM-dd") : null,
    };

    private static Task<Dictionary<int, (int ExpedienteId, string Estado, string? Nota, string? Usuario, DateTime Cuando)>>
        FirmasDelCierreAsync(IDbConnection db, int cierreId) => FirmasDatos.DeCierreAsync(db, cierreId);

    /// <summary>Festivos de ley del año: los que se aplican sin captura.</summary>
    private static class CortesAplicados
    {
        public static Dictionary<DateTime, string> PorLlave(int anio) => AsistenciaCalculo.FestivosLey(anio);
    }

    /// <summary>Festivos capturados en la tabla de festivos para el año.</summary>
    private static Task<List<(DateTime Dia, string Nombre)>> CortesPendientesAsync(IDbConnection db, int anio)
        => FestivosDatos.AnioAsync(db, anio);
}

/// <summary>
/// Compile-only stand-in for the statements of the written reports (actas) filed in the employee's
/// file: where they are kept is not in the source, so the check answers false and the statement "".
/// </summary>
internal static class ActasSql
{
    internal static Task<bool> Tabla(IDbConnection db) => Task.FromResult(false);
    internal static string Registradas => "";
}
