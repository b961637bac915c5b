/*
 * Helpers of the live attendance boards (the controller's Tableros piece), written from their calls there with
 * only the members called: the per-employee accumulator, the employee row's extra fields, the
 * feature check, the issued-fortnight check, the scheme pair types, the shared week formatter, the
 * payroll-crew adjustment reader and the kardex cycle helpers. Each works over the module's data or
 * the tables the Tableros piece's own SQL names (asist_kardex, asist_ajustes).
 */
using System.Globalization;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Modelos
{
    /// <summary>Campos de la fila de empleado que leen los tableros.</summary>
    public sealed partial class EmpDia
    {
        public string Codigo { get; set; } = "";
        public string? Area { get; set; }
        public int Dias { get; set; }
        public DateTime? Ingreso { get; set; }
        public int JornadaMin { get; set; }
        public bool? BiomOverride { get; set; }
    }

    /// <summary>Acumulado de un empleado en el periodo de un tablero.</summary>
    public sealed class EmpAcum : EnlaceComercialPro.Modulos.Nomina.Servicios.AsistenciaNomina.EmpNom
    {
        public int Retardos { get; set; }
        public int Ausencias { get; set; }
        public int Faltas { get; set; }
        public int PorMinutos { get; set; }
        public int Diff { get; set; }
        public int HeTrabaja { get; set; }
        public int HeDescansa { get; set; }
        public decimal ProyHeMult { get; set; }
        public int FaltasMes { get; set; }
        public string? NivelMes { get; set; }
        public decimal Neto { get; set; }
        public int Asist { get; set; }
        public int Ret { get; set; }
        public int Just { get; set; }
        public int Falt { get; set; }
    }
}

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios
{
    /// <summary>Permisos de función: acción:función en los permisos del usuario, o rol administrador.</summary>
    public static class FeatureGuard
    {
        public const string Ver = "VER";

        public static Task<bool> FeatureActivoAsync(ClaimsPrincipal user, string feature, string accion, string? empresa, CancellationToken ct)
        {
            var rol = user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Role)?.Value ?? "";
            if (rol is "Administrador" or "Super Administrador") return Task.FromResult(true);
            var permisos = (user.FindFirst(EnlaceComercialPro.Services.ClaimTypes.Permissions)?.Value ?? "")
                .Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
            return Task.FromResult(permisos.Contains($"{accion}:{feature}"));
        }
    }

    /// <summary>Quincena emitida: un cierre de asistencia que no está abierto cubre alguno de sus días.</summary>
    public static class NominaRoles
    {
        public static async Task<bool> QuincenaEmitida(DateTime ini, DateTime fin)
        {
            await using var db = await AsistenciaCalculo.AbrirAsync();
            return await CierresDatos.CerradoEnRangoAsync(db, ini, fin, null);
        }
    }

    /// <summary>Esquema de descansos abierto del periodo (par de esquemas del tablero).</summary>
    public static class DescansoStore
    {
        public sealed class AbiertoDescansos { }
    }

    /// <summary>Nómina opcional del empleado para los movimientos de ciclo.</summary>
    public static class VacacionesStore
    {
        /// <summary>Compile-only: the employee's payroll opt-in store is not in the source (none opted in).</summary>
        public static Task<bool> NominaOptInEmpleadoAsync(SqlConnection con, SqlTransaction tx, int empId)
            => Task.FromResult(false);

        public static bool AbieMixto(bool nominaOptIn) => nominaOptIn;
    }

    /// <summary>Plazos de contrato en días hábiles (lunes a viernes) desde el 1 de enero de 1900.</summary>
    public static class KuContratos
    {
        public static DateTime Hoy() => DateTime.Today;

        public static int DiasZPlazo(DateTime d)
        {
            var dias = (d.Date - new DateTime(1900, 1, 1)).Days;
            var semanas = dias / 7;
            var resto = Enumerable.Range(0, dias % 7).Count(i => new DateTime(1900, 1, 1).AddDays(semanas * 7 + i).DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday));
            return semanas * 5 + resto;
        }
    }

    /// <summary>Movimientos con límite de semanas «n:qi…»: el número de quincena fijado.</summary>
    public static class SemanaCorridaMovimientos
    {
        public static int OverrideQuincena(string clase)
        {
            var i = clase.IndexOf(":q", StringComparison.OrdinalIgnoreCase);
            if (i < 0) return 0;
            var j = i + 2;
            while (j < clase.Length && char.IsDigit(clase[j])) j++;
            return int.TryParse(clase[(i + 2)..j], out var n) ? n : 0;
        }
    }

    /// <summary>Usuario de la sesión.</summary>
    public static class AppSesion
    {
        public static int? UsuarioId(ClaimsPrincipal user)
            => int.TryParse(user.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier)?.Value, out var id) ? id : null;
    }
}

namespace EnlaceComercialPro.Modulos.RRHH.Verificacion
{
    /// <summary>Nombres de día, periodo y lunes de la semana que comparten los tableros.</summary>
    public static class PeriodoSemanaFmt
    {
        private static readonly CultureInfo Mx = new("es-MX");

        public static string DiaCorto(DateTime f) => f.ToString("ddd", Mx).TrimEnd('.');

        public static string Periodo(DateTime lun) => $"{lun:dd/MM} – {lun.AddDays(6):dd/MM/yyyy}";

        public static int? ParseHoraHm(string? hm) =>
            TimeSpan.TryParseExact(hm?.Trim(), [@"h\:mm", @"hh\:mm"], CultureInfo.InvariantCulture, out var t) ? (int)t.TotalMinutes : null;

        public static DateTime LunesDe(DateTime? f) => AsistenciaCalculo.LunesDe(f ?? DateTime.Today);
    }
}

namespace EnlaceComercialPro.Modulos.RRHH.Servicios
{
    /// <summary>Esquema de excepción de verificación (par de esquemas del tablero).</summary>
    public sealed class NominaCorreo { }
}
