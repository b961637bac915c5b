/*
 * Members of the attendance controller that its standard-shift change (the TurnoEstandar piece, POST cambiar-turno)
 * and its per-department shift plan (the TurnosDepto piece, POST turnos-depto) call and that stand in none of the
 * parts, written from those callers. Most join a member of the module's data classes that does the
 * same job (PersonalDatos, PersonalEscrituraDatos, TurnosDatos, EsquemaDatos, Bitacora, the
 * controller's own lock, hour and closed-payroll helpers); the plan's simulation (SimContext,
 * DecidirTurnoNuevo) follows the apply path of the TurnosDepto piece, which reuses a fixed shift of the centre
 * with the same name and schedule and never edits one. The statements for the charge and payroll
 * rows of another generation (RH_TIEMPO_EXTRA_CARGOS, RH_NOMINA) and the shift-history check are
 * named SqlLoader texts, which the source does not hold.
 */
using System.Data;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    // ===== POST cambiar-turno (TurnoEstandar) =====

    private const int TimeoutBloqueoMs = 10000;

    /// <summary>Aplicar en todos los centros: el mismo derecho que editar la asistencia.</summary>
    private bool PuedeCentros() => PuedeEditar();

    private static class Cols
    {
        public static Task<bool> TablaExisteAsync(IDbConnection db, string tabla, IDbTransaction? tx) => db.ExisteTablaAsync(tabla, tx);
        public static Task<bool> ColumnaExisteAsync(IDbConnection db, string tabla, string columna, IDbTransaction? tx) => db.ExisteColumnaAsync(tabla, columna, tx);
    }

    private static async Task<bool> TieneHistorialTurnosAsync(IDbConnection db)
        => await db.ExecuteScalarAsync<int?>(SqlLoader.Cargar("Asistencia.TurnoHistorialExiste")) == 1;

    /// <summary>Centros de los empleados activos sin turno (null = los que no tienen centro).</summary>
    private static Task<List<int?>> IdsCentroAsync(IDbConnection db) => PersonalDatos.CentrosDeActivosSinTurnoAsync(db);

    /// <summary>Empleados activos sin turno: Id, centro, turno, fecha de ingreso y de asignación.</summary>
    private static Task<List<(int Id, int? CentroId, int? TurnoId, DateTime? VigDesde, DateTime? VigHasta)>> EmpleadosActivosAsync(IDbConnection db, IDbTransaction tx)
        => PersonalDatos.ActivosSinTurnoAsync(db, tx);

    private static Task<int> AplicarBloqueoAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
        => CandadoPermutaAsync(db, tx, recurso, esperaMs);

    private static Task<(int Id, string Nombre)> CentroPorNombreAsync(IDbConnection db, string nombre, IDbTransaction? tx)
        => PersonalDatos.CentroActivoPorNombreAsync(db, nombre, tx);

    private static async Task<bool> CentroInactivoExisteAsync(IDbConnection db, string nombre, IDbTransaction tx)
        => await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_CentroTrabajo WHERE UPPER(Nombre)=UPPER(@n) AND Activo=0", new { n = nombre }, tx) > 0;

    private static Task<int> CrearCentroAsync(IDbConnection db, string nombre, string usuario, IDbTransaction tx)
        => PersonalEscrituraDatos.CrearCentroAsync(db, nombre, usuario, tx);

    /// <summary>Filas actualizadas: 0 si el expediente ya tenía centro.</summary>
    private static Task<int> AsignarCentroAsync(IDbConnection db, int expedienteId, int centroId, string usuario, IDbTransaction tx)
        => PersonalEscrituraDatos.AsignarCentroSiNoTieneAsync(db, expedienteId, centroId, usuario, tx);

    private static Task InsertarCargoAsync(IDbConnection db, int expedienteId, int centroId, string usuario, string motivo,
        DateTime fecha, bool conNombreMedico, IDbTransaction tx)
        => db.ExecuteAsync(SqlLoader.Cargar(conNombreMedico ? "Asistencia.CambioTurnoCargoMedico" : "Asistencia.CambioTurnoCargo"),
            new { id = expedienteId, c = centroId, u = usuario, m = motivo, f = fecha }, tx);

    private static async Task<bool> NominaExisteAsync(IDbConnection db, int expedienteId, IDbTransaction tx)
        => await db.ExecuteScalarAsync<int>(SqlLoader.Cargar("Asistencia.CambioTurnoNominaExiste"), new { id = expedienteId }, tx) > 0;

    private static Task InsertarNominaAsync(IDbConnection db, int expedienteId, int centroId, DateTime fecha, string motivo, string usuario, IDbTransaction tx)
        => db.ExecuteAsync(SqlLoader.Cargar("Asistencia.CambioTurnoNomina"),
            new { id = expedienteId, c = centroId, f = fecha, m = motivo, u = usuario }, tx);

    private static Task<int> TurnoPorNombreAsync(IDbConnection db, int centroId, string nombre, IDbTransaction tx)
        => TurnosDatos.PorNombreEnCentroAsync(db, centroId, nombre, tx);

    private static Task<int> CrearTurnoAsync(IDbConnection db, string nombre, int centroId, TimeSpan entrada, TimeSpan salida,
        int tolerancia, int comida, string dias, string usuario, IDbTransaction tx)
        => TurnosDatos.InsertarSimpleAsync(db, nombre, centroId, entrada, salida, tolerancia, comida, dias, usuario, tx);

    private Task RegistrarBitacoraAsync(SqlConnection db, string accion, string detalle, IDbTransaction tx)
        => Bitacora.RegistrarAsync(db, Usuario, accion, detalle, HttpContext.Connection.RemoteIpAddress?.ToString(), tx);

    /// <summary>
    /// "entrada|salida|comida|tolerancia|días" en un turno; null si una hora no es hh:mm, entrada y
    /// salida coinciden, la comida o la tolerancia no son minutos o los días no son 7 dígitos 0/1
    /// (vacío: toda la semana, como en turnos-depto).
    /// </summary>
    internal static TurnoDefinicion? LoteDe(string texto)
    {
        var p = texto.Split('|');
        if (p.Length != 5) return null;
        TimeSpan? ent = Ts(p[0]), sal = Ts(p[1]);
        if (ent == null || sal == null || ent == sal) return null;
        if (!int.TryParse(p[2], out var comida) || comida < 0 || !int.TryParse(p[3], out var tol) || tol < 0) return null;
        var dias = NominaRepo.NormalizarDias(p[4]) ?? (string.IsNullOrWhiteSpace(p[4]) ? "1111111" : null);
        return dias == null ? null : new TurnoDefinicion(ent.Value, sal.Value, comida, tol, dias);
    }

    // ===== POST turnos-depto (TurnosDepto) =====

    /// <summary>Lectores y reglas de turnos que usa el acomodo por departamento.</summary>
    private static class NominaRepo
    {
        public static TimeSpan? ParseHora(string? hora) => Ts(hora);

        /// <summary>
        /// Días como el catálogo los guarda: 7 dígitos 0/1 de lunes a domingo. Acepta esa forma o
        /// las letras de los días ("L,M,X,J,V"); null si no es ninguna de las dos.
        /// </summary>
        public static string? NormalizarDias(string? dias)
        {
            var d = Regex.Replace((dias ?? "").ToUpperInvariant(), @"[\s,;]", "");
            if (Regex.IsMatch(d, "^[01]{7}$")) return d;
            if (d.Length == 0 || !Regex.IsMatch(d, "^[LMXJVSD]+$")) return null;
            return string.Concat("LMXJVSD".Select(c => d.Contains(c) ? '1' : '0'));
        }

        /// <summary>Empleados activos del centro con su departamento, turno y fecha de ingreso.</summary>
        public static Task<List<EmpDepto>> EmpleadosPorDeptoAsync(IDbConnection db, int centroId, IDbTransaction? tx = null)
            => AsistenciaPermisos.EmpleadosDeCentro(db, centroId, tx);

        /// <summary>Asistencia de hoy cerrada en algún centro (el mismo aviso que pasa la asignación masiva).</summary>
        public static Task<bool> SoloNuevosAsync(IDbConnection db) => NominaEdicionService.EsNominaCerradaExactaAsync(db, 0);

        public static Task<int> BloqueoAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
            => CandadoPermutaAsync(db, tx, recurso, esperaMs);
    }

    /// <summary>Turnos del centro y turnos nuevos planeados (clave → nombre, horario, departamentos).</summary>
    private sealed class SimContext
    {
        public List<TurnoCentroRow> delCentro = new();
        public Dictionary<string, (string, NuevoTurnoDto, List<string>)> nuevos = new();
        public HashSet<string> planeados = new();
    }

    /// <summary>
    /// Decide qué turno usa <paramref name="t"/>: un turno fijo del centro con el mismo nombre y
    /// horario (sin nombre, cualquiera con el horario) o uno nuevo ya planeado; si no, lo planea
    /// (sin nombre recibe "T" y el primer número libre). Devuelve el error, o null.
    /// </summary>
    private static string? DecidirTurnoNuevo(NuevoTurnoDto t, string depto, out TurnoCentroRow? eUsado, out string? cUsada, ref SimContext sim)
    {
        cUsada = null;
        eUsado = sim.delCentro.FirstOrDefault(x => string.Equals(x.Nombre, t.Nombre, StringComparison.OrdinalIgnoreCase) && x.Fijo && x.Clave == t.Clave)
              ?? (t.Nombre == null ? sim.delCentro.FirstOrDefault(x => x.Fijo && x.Clave == t.Clave) : null);
        if (eUsado != null) return null;
        if (t.Nombre != null && sim.delCentro.Any(x => string.Equals(x.Nombre, t.Nombre, StringComparison.OrdinalIgnoreCase)))
            return $"ya existe el turno '{t.Nombre}' con otro horario en este centro.";

        foreach (var (clave, (_, n, deptos)) in sim.nuevos)
            if (t.Nombre != null ? string.Equals(n.Nombre, t.Nombre, StringComparison.OrdinalIgnoreCase) : n.Clave == t.Clave)
            {
                if (!deptos.Contains(depto)) deptos.Add(depto);
                cUsada = clave;
                return null;
            }

        var nombre = t.Nombre;
        if (nombre == null)
        {
            var usados = new HashSet<string>(sim.delCentro.Select(x => x.Nombre).Concat(sim.planeados), StringComparer.OrdinalIgnoreCase);
            var i = 1;
            while (usados.Contains($"T{i}")) i++;
            nombre = $"T{i}";
        }
        cUsada = nombre.ToUpperInvariant();
        sim.planeados.Add(nombre);
        sim.nuevos[cUsada] = (nombre, t, new List<string> { depto });
        return null;
    }
}

/// <summary>Clave y texto de un turno nuevo, en la forma del catálogo del centro (TurnoCentroRow).</summary>
public partial class AsistenciaController
{
    internal sealed partial class NuevoTurnoDto
    {
        public string Clave => $"{Ent:hh\\:mm}-{Sal:hh\\:mm}-{Comida}-{Dias}";
        public string Texto => $"{Ent:hh\\:mm}–{Sal:hh\\:mm}";
    }
}

internal static class TurnoLoteExtensiones
{
    public static AsistenciaController.TurnoDefinicion? ToLote(this string texto) => AsistenciaController.LoteDe(texto);
}
