/*
 * What the ImportFitController pieces call and no piece defines, written from those calls: the
 * payroll company context (injected through the constructor of the EnviosCpq piece, resolved on demand, see
 * AsegurarTenantAsync), the payroll and attendance connections, the log, and the period checks of Afectar, joined to PrenominaDatos
 * where the query stands there. ParsePD, ParseDH, DecOf and Leer are carried over from the
 * SynoBex piece of this controller (built; its own parsers, over field classes, are dropped as repeats).
 */
using System.Data;
using System.Globalization;
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private readonly INominaCompanyContext _tenant;
    private INominaCompanyContext? _tRef;
    private readonly List<string> _avisosFormulas = new();

    /// <summary>Contexto de empresa de nómina en uso: el preparado por AsegurarTenantAsync o el inyectado.</summary>
    private INominaCompanyContext T => _tRef ?? _tenant;

    /// <summary>Afectar sólo se permite cuando la BD de nómina corresponde a la empresa seleccionada (o no se sabe).</summary>
    private bool AfectarPortalPermitido => T.CorrespondeAEmpresa != false;

    private SqlConnection Cpq() =>
        new(T.ConnectionString);

    private SqlConnection CrearConexion() => Cpq();

    /// <summary>Conexión a la BD de personal de la empresa (cierres de asistencia).</summary>
    private SqlConnection Ecp() =>
        new(HttpContext.RequestServices.GetRequiredService<IPersonalContext>().ConnectionString);

    private ILogger Log() => HttpContext.RequestServices.GetRequiredService<ILogger<ImportFitController>>();

    private void Bitacora(string accion, int idPeriodo, string detalle) =>
        Log().LogInformation("Nómina {Accion}: periodo {IdPeriodo} en {Db} por {Usuario}: {Detalle}",
            accion, idPeriodo, T.Db, User.Identity?.Name ?? "sistema", detalle);

    /// <summary>Calcula el periodo con MotorPrenomina; sus avisos quedan en _avisosFormulas.</summary>
    private Task<(int, int, decimal, decimal, List<(string, string, string)>)> CalcularAsync(SqlConnection db, int idPeriodo, bool persistirVariables) =>
        new MotorPrenomina(T, HttpContext.RequestServices.GetRequiredService<Plataforma.Datos.NominaSchemaProvisioner>(), _avisosFormulas)
            .CalcularAsync(db, idPeriodo, persistirVariables);

    // ── Afectar: comprobaciones y pasos sobre PrenominaDatos ─────────────

    private static Task<bool> PeriodoYaAfectadoAsync(SqlConnection cn, int idPeriodo) => Servicios.PeriodoNomina.EstaAfectadoAsync(cn, idPeriodo);

    private static Task<bool> ExisteAfectacionAsync(SqlConnection cn, int idPeriodo, SqlTransaction tx) => PrenominaDatos.ExisteDeltaAsync(cn, idPeriodo, tx);

    /// <summary>Cerrado, Calculado, Ejercicio y Mes del periodo; null si no existe.</summary>
    private static async Task<dynamic?> ObtenerPeriodoAsync(SqlConnection cn, int idPeriodo)
    {
        var estado = await PrenominaDatos.EstadoPeriodoAsync(cn, idPeriodo);
        var ejercicio = await PrenominaDatos.EjercicioMesAsync(cn, idPeriodo);
        if (estado == null || ejercicio == null) return null;
        var fechas = await PrenominaDatos.FechasPeriodoAsync(cn, idPeriodo);
        // Calculated is the mark MotorPrenomina leaves; the month is the one the period's last day falls in.
        var calculo = await MotorPrenominaDatos.PeriodoAsync(cn, idPeriodo);
        return new
        {
            Cerrado = Convert.ToInt32(estado.Bloqueado ?? 0) != 0 ? 1 : 0,
            Calculado = calculo != null && Convert.ToInt32(calculo.WC_CALCULADO ?? 0) != 0 ? 1 : 0,
            Ejercicio = Convert.ToInt32(ejercicio.Ejercicio),
            Mes = fechas.Fechafin.Month,
        };
    }

    /// <summary>Empleados con neto negativo: mientras haya alguno no se afecta.</summary>
    private static async Task<IEnumerable<dynamic>> ObtenerEmpleadosBloqueantesAsync(SqlConnection cn, int idPeriodo)
    {
        var empleados = (await PrenominaDatos.EmpleadosCodigoAsync(cn)).ToDictionary(e => e.Id, e => e.Codigo);
        return (await PrenominaDatos.NetosNegativosAsync(cn, idPeriodo))
            .Where(r => Convert.ToDecimal(r.Importe ?? 0m) < 0m)
            .Select(r => (dynamic)new
            {
                Codigo = empleados.GetValueOrDefault((int)r.Empleado_Id) ?? "",
                Nombre = (string)(r.Nombre ?? ""),
                Neto = Convert.ToDecimal(r.Importe),
            }).ToList();
    }

    /// <summary>Toma el candado del periodo en la transacción; false si está afectado, ocupado o no existe.</summary>
    private static async Task<bool> BloquearPeriodoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) =>
        await Servicios.PeriodoNomina.AsegurarMutableAsync(cn, idPeriodo, tx) == 0 && await Servicios.PeriodoNomina.ExisteAsync(cn, tx, idPeriodo);

    /// <summary>Estado del periodo (1 = afectado).</summary>
    private static Task<int> EstadoPeriodoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) => Servicios.PeriodoNominaCandado.LeerEstadoAsync(cn, idPeriodo, tx);

    private static Task<int> PrepararAfectacionAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) => PrenominaDatos.CrearDeltaAsync(cn, tx, idPeriodo);

    private static Task<int> ContarMovimientosAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) => PrenominaDatos.ContarDeltaAsync(cn, tx, idPeriodo);

    private static Task<int> LimpiarAcumuladosAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int ejercicio) => PrenominaDatos.AsegurarAcumuladosAsync(cn, tx, idPeriodo, ejercicio);

    private static Task<int> ActualizarAcumuladosAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int ejercicio, int mes, int signo) =>
        PrenominaDatos.AplicarDeltaAsync(cn, tx, idPeriodo, ejercicio, mes, signo);

    private static Task MarcarAfectadoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, bool afectado) => PrenominaDatos.MarcarAfectadoAsync(cn, tx, idPeriodo, afectado);

    // ── Parseo de los ficheros de ancho fijo (del ImportFitController de SynoBex) ──

    internal static List<MovFit> ParsePD(string text)
    {
        var list = new List<MovFit>();
        foreach (var line in text.Split('\n'))
        {
            if (line.Length < 38) continue;
            var codigo = line.Substring(0, 8).Trim(); if (string.IsNullOrEmpty(codigo)) continue;
            var tipo = line[15]; if (tipo != 'A' && tipo != 'B' && tipo != 'C') continue;
            if (!int.TryParse(line.Substring(16, 3).Trim(), out var numero)) continue;
            list.Add(new MovFit(codigo, numero, tipo, DecOf(line.Substring(21, 15))));
        }
        return list;
    }

    internal static List<IncFit> ParseDH(string text)
    {
        var list = new List<IncFit>();
        foreach (var line in text.Split('\n'))
        {
            if (line.Length < 47) continue;
            var codigo = line.Substring(0, 8).Trim(); if (string.IsNullOrEmpty(codigo)) continue;
            var nombre = line.Substring(9, 32).Trim();
            if (!DateTime.TryParseExact(line.Substring(41, 6).Trim(), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var fecha)) continue;
            list.Add(new IncFit(codigo, nombre, DecOf(line.Substring(47, Math.Min(15, line.Length - 47))), fecha));
        }
        return list;
    }

    private static decimal DecOf(string s) => decimal.TryParse(s.Trim().Replace(',', '.'), NumberStyles.Number, CultureInfo.InvariantCulture, out var v) ? v : 0m;

    private static async Task<string> Leer(IFormFile? f)
    {
        if (f == null || f.Length == 0) return "";
        using var ms = new MemoryStream(); await f.CopyToAsync(ms);
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        return Encoding.GetEncoding(1252).GetString(ms.ToArray()); // ASPE va en Windows-1252 (acentos)
    }
}
