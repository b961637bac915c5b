/*
 * Members of AsistenciaController that the live attendance boards (the Tableros piece) call and that the class
 * lacks, written from those calls: the scheme pair, the live week loader, the incidence counts, the
 * closed-fortnight board, the centre list, the week's overtime records, the text formats and the
 * weekly net of a day. The boards open their connections through AsistenciaCalculo.AbrirAsync, so
 * the controller hands it the way to the company's attendance connection, resolved only when opened.
 */
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : IAsyncActionFilter
{
    Task IAsyncActionFilter.OnActionExecutionAsync(ActionExecutingContext context, ActionExecutionDelegate next)
    {
        AsistenciaCalculo.UsarConexion(() => _personal?.Resuelta == true ? _personal.ConnectionString : null);
        return next();
    }

    /// <summary>Día de una persona en la semana en vivo.</summary>
    public sealed record DiaTablero(int empleadoId, string? codigo, string? nombre, string? centro, string fecha,
        string estado, string clase, string? entrada, string? salida, decimal horas);

    /// <summary>Par de esquemas con que se calculan los tableros: verificación y descansos abiertos.</summary>
    private (EnlaceComercialPro.Modulos.RRHH.Servicios.NominaCorreo lv, DescansoStore.AbiertoDescansos? ado) EsquemasLabConf()
        => (new EnlaceComercialPro.Modulos.RRHH.Servicios.NominaCorreo(), null);

    /// <summary>Semana en vivo (vivo hasta el último dato, después el cálculo del resto) con sus filas por persona y día.</summary>
    private async Task<(List<DiaTablero> dias, Dictionary<int, List<AsistenciaCalculo.Dia>> cal)> CargarSemanaVivo(
        DateTime s, DateTime e, EnlaceComercialPro.Modulos.RRHH.Servicios.NominaCorreo lv, DescansoStore.AbiertoDescansos? ado)
    {
        var cal = await CalcularVivoEhistoricoAsync(s, e, await AsistenciaCalculo.HoyAlAsync(HttpContext.RequestAborted), lv, ado);
        await using var db = await AsistenciaCalculo.AbrirAsync();
        var emps = (await Dapper.SqlMapper.QueryAsync<EmpDia>(db, AsistenciaCalculo.SqlEmpresasYEmpleados())).ToDictionary(x => x.Id);
        var dias = cal.SelectMany(kv => kv.Value.Select(d =>
        {
            emps.TryGetValue(kv.Key, out var em);
            return new DiaTablero(kv.Key, em?.Codigo, em?.Nombre, em?.Centro, d.Fecha.ToString("yyyy-MM-dd"), d.Estado, d.Clase,
                d.Entrada?.ToString("HH:mm"), d.Salida?.ToString("HH:mm"), Math.Round(AsistenciaCalculo.MinDia(d) / 60m, 1));
        })).ToList();
        return (dias, cal);
    }

    /// <summary>Cuenta de días por estado.</summary>
    private static Dictionary<string, int> ContarIncidencias(IEnumerable<string> estados)
        => estados.GroupBy(x => x).ToDictionary(g => g.Key, g => g.Count());

    private static Dictionary<string, int> ContarIncidencias(IEnumerable<DiaTablero> dias) => ContarIncidencias(dias.Select(d => d.estado));

    /// <summary>Configuración del cierre, leída una vez para todas las semanas.</summary>
    private static async Task<object> CargarCabeceraEConfigAsync(SqlConnection db) => await CfgCierreAsync(db);

    private async Task<List<(int Id, string Nombre)>> CentrosAsync()
    {
        await using var db = await AsistenciaCalculo.AbrirAsync();
        return await CentrosAsync(db);
    }

    /// <summary>Quincena ya cerrada: sus semanas con el resumen y los acumulados por persona.</summary>
    private async Task<IActionResult> Tablero((DateTime qI, DateTime qF, Dictionary<int, List<AsistenciaCalculo.Dia>> cal,
        IEnumerable<EmpDia> emps, Dictionary<int, EmpAcum> empAcc, int totalCols, int diasCaptura, int diasFeriado) q)
    {
        return Ok(new
        {
            quincena = new { inicio = q.qI.ToString("yyyy-MM-dd"), fin = q.qF.ToString("yyyy-MM-dd"),
                cols = q.totalCols, captura = q.diasCaptura, feriados = q.diasFeriado },
            semanas = AsistenciaCalculo.SemanasQuincena(q.qI, q.qF).Select(s => new
            {
                inicio = s.Item1.ToString("yyyy-MM-dd"), fin = s.Item2.ToString("yyyy-MM-dd"),
                resumen = ContarIncidencias(q.cal.Values.SelectMany(x => x.Where(d => d.Fecha >= s.Item1 && d.Fecha <= s.Item2).Select(d => d.Estado)))
            }),
            acumulados = q.emps.Select(e => new
            {
                empleadoId = e.Id, codigo = e.Codigo, nombre = e.Nombre, centro = e.Centro, area = e.Area,
                retardos = q.empAcc[e.Id].Retardos, ausencias = q.empAcc[e.Id].Ausencias, faltas = q.empAcc[e.Id].Faltas,
                diff = FormatearDiff(q.empAcc[e.Id].Diff),
                heTrabaja = FormatearExtras(q.empAcc[e.Id].HeTrabaja), heDescansa = FormatearExtras(q.empAcc[e.Id].HeDescansa)
            }),
            centros = await CentrosAsync()
        });
    }

    /// <summary>Registros de tiempo extra de la semana (detectados, autorizados y su estado).</summary>
    private static async Task<List<HeRow>> AjustesDeSemanaAsync(DateTime desde, DateTime hasta)
    {
        await using var db = await AsistenciaCalculo.AbrirAsync();
        return await HorasExtraDatos.RangoAsync(db, desde, hasta);
    }

    /// <summary>Minutos con signo como "+h:mm" / "-h:mm".</summary>
    private static string FormatearDiff(int min) => (min < 0 ? "-" : "+") + FormatearExtras(Math.Abs(min));

    /// <summary>Minutos como "h:mm".</summary>
    private static string FormatearExtras(int min) => $"{min / 60}:{min % 60:00}";

    private static string PrimeraMayuscula(string s) => string.IsNullOrEmpty(s) ? s : char.ToUpper(s[0]) + s[1..];

    private static DateTime LocalDay() => DateTime.Today;

    /// <summary>Día que entra a la cuenta de la semana: laborable y ya dado de alta.</summary>
    private static bool AceptaIncidencia(AsistenciaCalculo.Dia d) => d.EsLaborable && !d.PreIngreso;

    /// <summary>
    /// Lo que el día aporta al neto de la semana: un día pagado (con checada o justificado con goce)
    /// vale su parte del séptimo día (7 / días laborables del turno).
    /// </summary>
    private static decimal AjusteSemanal(EmpDia e, AsistenciaCalculo.Dia d)
    {
        var pagado = AsistenciaCalculo.EstadoConChecada(d.Estado) || d.Clase is "permiso" or "vacaciones" || d.Estado == "Feriado";
        return !pagado ? 0m : e.Dias > 0 ? Math.Round(7m / e.Dias, 4) : 1m;
    }

    /// <summary>Expedientes cuyos ajustes tocan al empleado: él mismo.</summary>
    private static IEnumerable<int> EmpMalla(SqlConnection con, EnlaceComercialPro.Modulos.Nomina.Servicios.AsistenciaNomina.EmpNom en) => [en.Emp.Id];

    /// <summary>Mensaje del choque de un alta de ciclo con otro movimiento.</summary>
    private static string MsgChoque(DateTime? disp, DateTime ocupadoyA)
        => disp.HasValue
            ? $"El periodo se encima con otro movimiento ocupado hasta el {ocupadoyA:yyyy-MM-dd}; disponible desde el {disp:yyyy-MM-dd}."
            : "El periodo se encima con un movimiento abierto.";
}
