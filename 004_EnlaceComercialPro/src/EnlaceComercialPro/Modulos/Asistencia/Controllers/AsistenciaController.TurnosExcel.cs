/*
 * Members of the attendance controller that its bulk shift import (the AplicarExcelTurnos piece) calls and that stand in
 * none of the parts, written from that caller over the module's data classes: the employees to
 * move (PersonalDatos.ParaAsignarTurnoAsync), the centre of each shift, the closed-payroll flag, the
 * transaction's application lock, the centre's shifts and the creation of a shift from an import
 * row. The lock's resource name and wait are this file's own.
 */
using System.Data;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private const string AppLockTurnosMasivo = "asistencia_turnos_masivo";
    private const int AppLockTimeout = 5000;

    /// <summary>Horario de un turno nuevo pedido en una fila de importación.</summary>
    internal sealed partial class NuevoTurnoDto
    {
        public string? Nombre { get; set; }
        public TimeSpan Ent { get; set; }
        public TimeSpan Sal { get; set; }
        public int Comida { get; set; }
        public string Dias { get; set; } = "";
    }

    private static (TurnoCentroRow? turno, string nombre, string? error) ResolverHorario(
        List<TurnoCentroRow> delCentro, NuevoTurnoDto n, HashSet<string> planeados)
        => ResolverHorario(delCentro, new HorarioXl { Nombre = n.Nombre, Ent = n.Ent, Sal = n.Sal, Comida = n.Comida, Dias = n.Dias }, planeados);

    private sealed class EmpleadoTurno
    {
        public int Id { get; init; }
        public int? CentroId { get; init; }
        public int? TurnoId { get; init; }
        public DateTime? FechaIngreso { get; init; }
    }

    private static class NominaEdicionService
    {
        /// <summary>Expediente, centro, turno actual y desde cuándo lo tiene, por expediente.</summary>
        public static async Task<Dictionary<int, EmpleadoTurno>> EmpleadosPorIdsAsync(IDbConnection db, List<int> ids)
            => (await PersonalDatos.ParaAsignarTurnoAsync(db, ids))
                .GroupBy(x => x.Item1)
                .ToDictionary(g => g.Key, g => new EmpleadoTurno { Id = g.Key, CentroId = g.First().Item3, TurnoId = g.First().Item4, FechaIngreso = g.First().Item5 });

        public static Task<Dictionary<int, int?>> IndiceTurnoConCentroAsync(IDbConnection db) => TurnosDatos.CentroDeCadaActivoAsync(db);

        /// <summary>Asistencia cerrada hoy (en el centro indicado, o en cualquiera con 0).</summary>
        public static Task<bool> EsNominaCerradaExactaAsync(IDbConnection db, int centroId)
            => CierresDatos.CerradoEnRangoAsync(db, DateTime.Today, DateTime.Today, centroId > 0 ? centroId : null);
    }

    private static Task<int> AppLockAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
        => CandadoPermutaAsync(db, tx, recurso, esperaMs);

    /// <summary>Hora "hh:mm" de un día (hasta 24:00); null si no es válida.</summary>
    private static TimeSpan? Ts(string? s)
        => TimeSpan.TryParse((s ?? "").Trim(), out var t) && t >= TimeSpan.Zero && t <= TimeSpan.FromHours(24) ? t : null;

    /// <summary>
    /// Días de una celda ("M1, X2, J3") en la forma en que el turno los guarda ("M1X2J3"); null si
    /// falta alguno o un código no es M1..D7.
    /// </summary>
    private static string? DiasCSV(string? s)
    {
        var d = Regex.Replace((s ?? "").ToUpperInvariant(), @"[\s,;]", "");
        return d.Length > 0 && Regex.IsMatch(d, @"^(M[1-7]|X[1-7]|J[1-7]|V[1-7]|S[1-7]|D[1-7])+$") ? d : null;
    }

    private static Task<List<TurnoCentroRow>> TurnosDelCentroAsync(IDbConnection db, int centroId, IDbTransaction? tx)
        => TurnosDatos.DelCentroAsync(db, centroId, tx);

    /// <summary>Alta del turno del centro con el horario de la fila (tolerancia de 5 minutos).</summary>
    private Task<int> CrearTurnoHorarioAsync(IDbConnection db, IDbTransaction tx, int centroId, string nombre, NuevoTurnoDto t)
        => TurnosDatos.InsertarSimpleAsync(db, nombre, centroId, t.Ent, t.Sal, 5, t.Comida, t.Dias, Usuario, tx);
}
