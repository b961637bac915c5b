/*
 * Members of the attendance controller that its CierrePdf and Completar pieces call and that stand in none of
 * them, written from their callers: an employee's shift and centre, the shift each employee works
 * on a date (with its entry and exit as minutes of the day), the HH:mm text of a minute count, the
 * week start, and the employees a user is in charge of.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Turno que aplica a un empleado en una fecha; horas en minutos desde la medianoche.</summary>
    internal sealed class SugerenciaTurno
    {
        public AsistenciaCalculo.Turno Turno { get; init; } = null!;
        public bool Labora { get; init; }
        public bool Habilitado => Turno.Activo;
        public int Entrada { get; init; }
        public int Salida { get; init; }
        /// <summary>Inicio y fin de la comida: el catálogo de turnos solo guarda su duración, así que quedan vacíos.</summary>
        public int? Comida { get; init; }
        public int? Regreso { get; init; }
        public int EntradaMin => Entrada;
        public int SalidaMin => Salida;
        public int? PausaIniMin => Comida;
        public int? PausaFinMin => Regreso;

        /// <summary>Fecha y hora de un minuto del turno; en un turno nocturno lo anterior a la entrada cae al día siguiente.</summary>
        public DateTime Momento(DateTime fecha, int min)
            => fecha.Date.AddMinutes(Turno.CruzaMedianoche && min < Entrada ? min + 1440 : min);
    }

    private static DateTime InicioSemana(DateTime f) => Lunes(f);

    private static string HoraDeMinutos(int min) => HorarioTurno.FormatoHora(min);

    /// <summary>Id, turno y centro del expediente; Item1 es 0 si no existe.</summary>
    private static Task<(int, int?, int?)> EmpleadoParaTurnoAsync(IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<(int, int?, int?)>(
            "SELECT Id, TurnoId, CentroTrabajoId FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id });

    /// <summary>
    /// Turno de cada empleado (Id, turno, centro) en <paramref name="dia"/>: el del catálogo, resuelto
    /// por rotación y horario del día. Los empleados sin turno o con un turno fuera del catálogo no aparecen.
    /// </summary>
    private static async Task<Dictionary<int, SugerenciaTurno>> TurnosSugeridosAsync(IDbConnection db,
        IEnumerable<(int, int?, int?)> empleados, DateTime dia)
    {
        var res = new Dictionary<int, SugerenciaTurno>();
        var lista = empleados.Where(e => e.Item2 is int).ToList();
        if (lista.Count == 0) return res;
        var turnos = await TurnosDatos.ActivosAsync(db);
        foreach (var (id, turnoId, _) in lista)
        {
            var t = turnos.FirstOrDefault(x => x.Id == turnoId);
            if (t == null) continue;
            var h = t.EnFecha(dia, turnos);
            res[id] = new SugerenciaTurno
            {
                Turno = h,
                Labora = h.Labora(dia),
                Entrada = (int)h.HoraEntrada.TotalMinutes,
                Salida = (int)h.HoraSalida.TotalMinutes,
            };
        }
        return res;
    }

    /// <summary>Expedientes activos que tienen al usuario como encargado.</summary>
    private static class EmpleadosEncargado
    {
        public static async Task<List<int>> ListarAsync(IDbConnection db, string usuario, int tope)
            => (await db.QueryAsync<int>(
                "SELECT TOP (@tope) ExpedienteId FROM dbo.Expedientes WHERE UsuarioEncargado = @usuario AND _BAJA = 0",
                new { usuario, tope })).ToList();
    }
}
