/*
 * Members of the attendance controller that its parts call and that stand in none of them, written
 * from their callers: the day context (ContextoGestion, the parts' shared shape, filled for a date
 * range: approved justifications, overtime, holidays, the centres' responsible users and the
 * caller's rights) and the shift swap of the Permutar and ValidarPermuta pieces (both employees, the shift each works on
 * a day, the swap's lock, overlap check, insert and days over PermutasDatos). Hor is moved here
 * from AsistenciaController.ReglasYPermutas.cs.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using SynoBex.Modulos.Asistencia.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private sealed partial class ContextoGestion
    {
        /// <summary>Quien gestiona el centro autoriza lo que se registra en él.</summary>
        public bool Autoriza(int? centroId) => Gestiona(centroId);
    }

    /// <summary>
    /// Contexto de los días de <paramref name="desde"/> a <paramref name="hasta"/>. Las lecturas cuyo
    /// texto no está en el código (holders compile-only con texto vacío) se omiten.
    /// </summary>
    private async Task<ContextoGestion> ContextoDiaAsync(IDbConnection db, DateTime desde, DateTime hasta)
    {
        desde = desde.Date; hasta = hasta.Date;
        if (hasta < desde) (desde, hasta) = (hasta, desde);
        var ctx = new ContextoGestion { Usuario = Usuario, Admin = Despacho.ReglaDeUsuario(User, 0), Rh = PuedeEditar() };
        ctx.Justificantes = await JustificantesDatos.VigentesAsync(db, desde, hasta);
        if (HorasExtraSql.Rango.Length > 0) ctx.HorasExtra = await HorasExtraDatos.RangoAsync(db, desde, hasta);
        if (FestivosSql.RangoAsync.Length > 0)
            foreach (var (dia, nombre) in await FestivosDatos.RangoAsync(db, desde, hasta)) ctx.Festivos[dia.Date] = nombre;
        for (var a = desde.Year; a <= hasta.Year; a++)
            foreach (var (dia, nombre) in AsistenciaCalculo.FestivosLey(a))
                if (dia.Date >= desde && dia.Date <= hasta) ctx.Festivos.TryAdd(dia.Date, nombre);
        if (await db.ExisteTablaAsync("dbo.EncargadoCentro"))
            foreach (var g in (await EncargadosDatos.TodosAsync(db)).GroupBy(x => x.CentroId))
                ctx.Encargados[g.Key] = g.Select(x => x.Usuario).ToHashSet(StringComparer.OrdinalIgnoreCase);
        return ctx;
    }

    private static class Sql
    {
        public static bool Eq(string? a, string b) => string.Equals(a?.Trim(), b, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>Permutas vigentes que chocan con el rango de alguno de los dos empleados.</summary>
    private static class PeriodosEvaluacion
    {
        public static async Task<(int, string)> ObtenerLeyendaBloqueoAsync(IDbConnection db, int idA, int idB,
            DateTime desde, DateTime hasta, int? excluirPermuta)
        {
            var (confirma, nombre) = await PermutasDatos.ChoqueAsync(db, idA, idB, desde, hasta, excluirPermuta);
            return confirma > 0 ? (confirma, $"{nombre} ya tiene una permuta en ese rango.") : (0, "");
        }
    }

    private static Task<List<EmpPerm>> ObtenerEmpPermAsync(IDbConnection db, int[] ids) => PersonalDatos.ParaPermutaAsync(db, ids);

    private static Task<List<AsistenciaCalculo.Turno>> ObtenerTurnosAsync(IDbConnection db, IDbTransaction? tx) => TurnosDatos.ActivosAsync(db, tx);

    /// <summary>
    /// Turno que el empleado trabaja el día: el del tramo de su historial que lo cubre, si no el de
    /// su expediente; con su rotación y horario del día, y su rol de descanso.
    /// </summary>
    private static AsistenciaCalculo.Turno? TurnoDelDia(EmpPerm emp, DateTime dia, List<AsistenciaCalculo.Turno> turnos,
        Dictionary<int, List<(int TurnoId, DateTime Ini, DateTime? Fin, int? PatronTurnoId)>> hist,
        Dictionary<int, RolDescanso> roles)
    {
        var tramo = hist.TryGetValue(emp.Id, out var h)
            ? h.Where(x => x.Ini.Date <= dia && (x.Fin == null || x.Fin.Value.Date >= dia)).OrderByDescending(x => x.Ini).FirstOrDefault()
            : default;
        var id = tramo.TurnoId > 0 ? tramo.TurnoId : emp.TurnoId;
        var t = turnos.FirstOrDefault(x => x.Id == id);
        if (t == null) return null;
        if (roles.TryGetValue(emp.Id, out var rol)) t = t.ConRol(rol);
        return t.EnFecha(dia, turnos);
    }

    /// <summary>
    /// Joins the shift name, start time and end time with fixed separators and a fixed time
    /// format.
    /// </summary>
    private static string Hor(EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Turno t)
        => t.Nombre + nsj.dltz(2555) + t.HoraEntrada.ToString(nsj.dltz(17950))
           + nsj.dltz(30838) + t.HoraSalida.ToString(nsj.dltz(17950));

    private static async Task<bool> TablasAsistenciaAsync(SqlConnection db) => await TablaAsync(db) && await PermutasDatos.TablaAsync(db);

    private Task<(string? Error, List<DiaPermuta> Dias, EmpPerm? EmpA, EmpPerm? EmpB)> PlanPermutaAsync(
        SqlConnection db, int idA, int idB, DateTime desde, DateTime hasta, int? excluirPermuta)
        => ValidarPermutaAsync(db, idA, idB, desde, hasta, excluirPermuta);

    /// <summary>Candado de aplicación de la transacción (sp_getapplock): negativo si no se obtuvo.</summary>
    private static Task<int> CandadoPermutaAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
        => EnlaceComercialPro.Modulos.Plataforma.Datos.CandadosDatos.TomarAsync(db, tx, recurso, esperaMs);

    private static Task<bool> PermutaTraslapadaAsync(IDbConnection db, IDbTransaction tx, int a, int b, DateTime desde, DateTime hasta)
        => PermutasDatos.HayChoqueAsync(db, tx, a, b, desde, hasta);

    private static Task<int> InsertarPermutaAsync(IDbConnection db, IDbTransaction tx, int a, int b, DateTime desde, DateTime hasta,
        int? centroId, string? motivo, bool autorizada, string usuario)
        => PermutasDatos.InsertarAsync(db, tx, a, b, desde, hasta, centroId, motivo, autorizada, usuario);

    /// <summary>Días de la permuta: cada uno toma el turno del otro.</summary>
    private static Task GuardarDiasPermutaAsync(IDbConnection db, IDbTransaction tx, int permutaId, EmpPerm a, EmpPerm b, List<DiaPermuta> dias)
        => PermutasDatos.GuardarDiasAsync(db, tx, permutaId, a.Id, b.Id, dias.Select(x => (x.Fecha, x.TA.Id, x.TB.Id)));
}
