/*
 * Members of the attendance controller that its parts call and that stand in none of them, written
 * from their callers: closing defaults and day texts, the photo folder, the operator's scope (the rule
 * of the module's location controller), the closed-period check, the payroll company, the shift move
 * with its history, and the schedule read from an import row with its match against the centre's
 * shifts. Values and statements that are not in the source are compile-only and say so.
 */
using System.Data;
using System.Text;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    public sealed partial class FilaSemana
    {
        private string _nombre = "";
    }

    private sealed partial class FiltroCentros
    {
        public HashSet<int>? alcance;
        public int? centro;
    }

    /// <summary>
    /// Payroll concept numbers used as closing defaults. Puntualidad, Despensa and PrimaDom are the
    /// numbers CfgCierreDto states; the other numbers are not in the source and answer 0.
    /// </summary>
    internal static class Esquema
    {
        internal static class Concepto
        {
            public const int Puntualidad = 32;
            public const int Despensa = 1292;
            public const int PrimaDom = 18;
            public const int Festivo = 0;
            public const int Festivo2 = 0;
            public const int Vacaciones = 0;
            public const int PrimaVac = 0;
        }
    }

    /// <summary>
    /// Day texts of the weekly sheet. "Falta" and "Retardo" are the texts the sheet maps; the other
    /// texts are not in the source and answer "".
    /// </summary>
    internal static class Incidencia
    {
        public const string Falta = "Falta";
        public const string Retardo = "Retardo";
        public const string Incapacidad = "";
        public const string DiaEconomico = "";
    }

    /// <summary>Concept key of an absence; its text is not in the source.</summary>
    internal static class CptClave
    {
        public const string Falta = "";
    }

    /// <summary>Phone-session defaults; their values are not in the source and answer 0.</summary>
    internal static class SesionesAsistencia
    {
        public const int RadioDefPlanta = 0;
        public const int PrecisionMaxDef = 0;
    }

    /// <summary>Named connection strings of the program's settings.</summary>
    private static class Exchange
    {
        public static string ConnectionStringDe(IConfiguration config, string nombre)
            => config.GetConnectionString(nombre) ?? "";
    }

    /// <summary>Carpeta de las fotos de asistencia de la empresa de la sesión.</summary>
    private string RaizAsistencia() => AsistenciaCalculo.RaizFotos(_config, _personal.Empresa ?? "");

    private static Task<bool> TablaRostroAsync(IDbConnection db) => RostrosDatos.TablaAsync(db);

    /// <summary>
    /// Editar es capacidad separada de ver: depende de la capacidad de
    /// administrador o de los permisos de edición de asistencia.
    /// (Same rule as AsistenciaUbicacionController, the module's location controller.)
    /// </summary>
    private bool PuedeEditar()
        => Despacho.ReglaDeUsuario(User, 0)
           || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(2544), 0)
           || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(2543), 0);

    /// <summary>
    /// centroIds que el operador ve: null = sin restricción (editor, permisos
    /// amplios o sin tabla de alcance). Vacío = no alcanza ninguno.
    /// (Same rule as AsistenciaUbicacionController, the module's location controller.)
    /// </summary>
    private async Task<HashSet<int>?> AlcanceAsync(IDbConnection? db)
    {
        if (PuedeEditar() || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(2546), 0) || Despacho.ReglaUsuarioConTexto(User, nsj.dltz(5583), 0)
            || !await Despacho.ExisteTablaAsync(db!, (int)nsh.dltr(1359)))
            return null;
        return await Despacho.AlcanceCentrosAsync(db!, Usuario, 1);
    }

    private static Task<bool> CerradoEnRangoAsync(IDbConnection db, DateTime ini, DateTime fin, int? centroId)
        => CierresDatos.CerradoEnRangoAsync(db, ini, fin, centroId);

    /// <summary>
    /// Empresa de nómina: la del colaborador en sesión de App, si no la de la petición
    /// (same rule as the part's Empresas()).
    /// </summary>
    private Task<INominaCompanyContext?> NominaAsync()
        => Task.FromResult(_empleadoApp > 0 ? _nominaApp : HttpContext.RequestServices.GetService<INominaCompanyContext>());

    /// <summary>
    /// Cambia el turno de un empleado a partir de <paramref name="desde"/>: false si ya tenía ese turno.
    /// El tramo del turno anterior queda en el historial cuando empezó antes de la nueva vigencia.
    /// The last flag carries a different setting at each caller and does not change the move.
    /// </summary>
    private async Task<bool> CambiarTurnoAsync(IDbConnection db, IDbTransaction tx, int expedienteId, int? turnoActual,
        DateTime? desdeActual, int? turnoNuevo, DateTime desde, string? motivo, bool marca)
    {
        if (turnoActual == turnoNuevo) return false;
        if (turnoActual != null && desdeActual is DateTime ini && ini.Date < desde.Date)
            await TurnoHistorialDatos.InsertarTramoAnteriorAsync(db, expedienteId, turnoActual, ini.Date, desde.Date.AddDays(-1), tx);
        await TurnoHistorialDatos.ReemplazarDesdeAsync(db, expedienteId, desde.Date, turnoNuevo,
            string.IsNullOrWhiteSpace(motivo) ? null : motivo, Usuario, tx);
        return true;
    }

    /// <summary>Hora guardada como texto ("08:00:00") en su forma hh:mm.</summary>
    private static string? Hhmm(string? hora) => hora is { Length: > 5 } ? hora[..5] : hora;

    /// <summary>Catálogo de claves de la nómina (tipo 5 agrupaciones, 4 departamentos).</summary>
    private static class CatalogoClave
    {
        public static async Task<List<(int codigo, string nombre)>> ListarAsync(IDbConnection db, int tipo)
            => (await db.QueryAsync<(int codigo, string nombre)>(AsistenciaDatosSql.CatalogoClave, new { tipo })).ToList();
    }

    /// <summary>Usuarios de la empresa sin agrupación asignada.</summary>
    private static class AsistenciaDepartamento
    {
        public static async Task<List<string>> SinEncuadramientoAsync(IDbConnection db, string empresa, int tipo)
            => (await db.QueryAsync<string>(AsistenciaDatosSql.UsuariosSinEncuadramiento, new { empresa, tipo })).ToList();
    }

    /// <summary>Horario leído de una fila de importación.</summary>
    internal sealed class HorarioXl
    {
        public string? Nombre { get; set; }
        public TimeSpan Ent { get; set; }
        public TimeSpan Sal { get; set; }
        public int Comida { get; set; }
        public string Dias { get; set; } = "";
        public string Clave => $"{Ent:hh\\:mm}·{Sal:hh\\:mm}·{Comida}·{Dias}";
    }

    private static string DiasClave(string? dias) =>
        string.Join(",", (dias ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Select(d => d.ToUpperInvariant()).OrderBy(d => d, StringComparer.Ordinal));

    /// <summary>
    /// Busca entre los turnos activos del centro uno con el mismo horario (entrada, salida, comida y días).
    /// Si la fila trae nombre y un turno del centro ya lo usa con otro horario, devuelve el conflicto.
    /// Sin coincidencia devuelve el nombre del turno a crear: el de la fila, o "T" más el primer número
    /// libre entre los turnos del centro y los ya planeados.
    /// </summary>
    private static (TurnoCentroRow? turno, string nombre, string? error) ResolverHorario(
        List<TurnoCentroRow> delCentro, HorarioXl h, HashSet<string> planeados)
    {
        var dias = DiasClave(h.Dias);
        var activos = delCentro.Where(t => t.Activo).ToList();
        var igual = activos.FirstOrDefault(t => t.HoraEntrada == h.Ent && t.HoraSalida == h.Sal
            && t.ComidaMin == h.Comida && DiasClave(t.Dias) == dias
            && (h.Nombre == null || string.Equals(t.Nombre, h.Nombre, StringComparison.OrdinalIgnoreCase)));
        if (igual != null) return (igual, igual.Nombre, null);
        if (h.Nombre != null)
        {
            if (activos.Any(t => string.Equals(t.Nombre, h.Nombre, StringComparison.OrdinalIgnoreCase)))
                return (null, h.Nombre, $"El turno «{h.Nombre}» ya existe en el centro con otro horario.");
            return (null, h.Nombre, null);
        }
        var usados = new HashSet<string>(delCentro.Select(t => t.Nombre.ToUpperInvariant()));
        usados.UnionWith(planeados.Select(p => p.ToUpperInvariant()));
        var n = 1;
        while (usados.Contains($"T{n}")) n++;
        return (null, $"T{n}", null);
    }

    /// <summary>The border municipality as the list compares it: accents dropped (the list's comparer folds case only).</summary>
    private static string SinAcentos(string? s)
    {
        var d = (s ?? "").Trim().Normalize(NormalizationForm.FormD);
        return new string(d.Where(c => System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) != System.Globalization.UnicodeCategory.NonSpacingMark).ToArray());
    }
}

internal static class AsistenciaTextoExtensiones
{
    /// <summary>Composed Unicode form, so an accent typed as a combining mark compares equal to the precomposed letter.</summary>
    public static string Normaliza(this string s) => s.Normalize(NormalizationForm.FormC);
}
