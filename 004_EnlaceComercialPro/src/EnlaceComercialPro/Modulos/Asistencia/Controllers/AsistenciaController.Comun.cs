/*
 * Serves the staff attendance endpoints and the helpers they share for database access, input
 * cleanup and parsing. Connections to the payroll and identity databases are opened on demand, and
 * callers check the attendance table first, answering 503 when it is missing. Submitted per-day
 * schedules are reduced to only the days that differ from the shift's base hours, and rest-day
 * modes come from a pattern and its start date. Codes are read from a JSON summary and concept
 * numbers from payroll text, both without duplicates. ParaEmpleado builds an instance outside
 * normal routing for one employee record.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

/// <summary>
/// Asistencia (checador). Este controlador atiende:
///   · DIA   — checadas del día de todo el personal (panel de asistencia).
///   · REVISAR — revisión de checadas.
///   · MANUAL — corrección de una jornada.
///   · TURNOS — parámetros de horario / comida.
///   · DISPOSITIVOS — dispositivos registrados.
/// </summary>
public partial class AsistenciaController : ControllerBase
{
    /// <summary>
    /// ¿El empleado tiene un justificante importado de Comercial que cubra el día
    /// <paramref name="d"/>?
    /// </summary>
    private static bool DeBritevex(ContextoGestion ctx, int expedienteId, DateTime d)
        => ctx.Justificantes.Any(j => j.Id == IdOrigenBritevex && j.ExpedienteId == expedienteId && j.FechaInicio <= d && j.FechaFin >= d);

    public AsistenciaController(IConnectionStringAccessor cs, ICompanyContext empresa, IPersonalContext personal,
        Microsoft.Extensions.Configuration.IConfiguration config, ILogger<AsistenciaController> log)
        => (_cs, _empresa, _personal, _config, _log) = (cs, empresa, personal, config, log);

    /// <summary>
    /// Each call returns a new, unopened connection, and the caller owns and disposes it.
    /// </summary>
    private SqlConnection Db() => new(_personal.ConnectionString);

    /// <summary>SqlConnection a Identidad.</summary>
    private SqlConnection DbIdentidad() => new(Exchange.ConnectionStringDe(_config, "Identidad"));

    private string Usuario => User.Identity?.Name ?? "desconocido";

    /// <summary>¿Ya está creada la tabla de asistencia?</summary>
    private static async Task<bool> TablaAsync(SqlConnection db) => await db.ExisteObjetoAsync("rrhhChecadas");

    private IActionResult SinTabla() => StatusCode(503, new { mensaje =
        "El módulo de asistencia aún no está instalado en la base de datos. Ejecuta la actualización de la base de datos." });

    /// <summary>
    /// Returns null for null or blank input and otherwise cuts to max characters, e.g. max 5 and "
    /// abcdefg " gives "abcde".
    /// </summary>
    private static string? Limpio(string? s, int max)
    {
        s = (s ?? "").Trim().Normaliza();
        return s.Length == 0 ? null : s.Length <= max ? s : s[..max];
    }


    private static string? NormalizarHorarioDias(string? raw, string dias, TimeSpan he, TimeSpan hs, int comida, out string? error)
    {
        error = null;
        // Raw text is split into non-empty trimmed parts, and a blank input means no per-day
        // schedule.
        var partes = (raw ?? "").Split(new[] { "" }, StringSplitOptions.RemoveEmptyEntries)
            .Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
        if (partes.Count == 0) return null;

        // Reuses the shift model's own per-day parser, so validation here matches how schedules
        // are later read.
        var porDia = new AsistenciaCalculo.Turno { HorarioDias = string.Join("", partes), ComidaMin = comida }.HorariosPorDia();
        // A parsed map with a different count than the parts means some part was rejected or
        // collapsed, so the whole input is refused.
        if (porDia.Count != partes.Count)
        {
            error = "";
            return null;
        }

        var distintos = new List<string>();
        foreach (var kv in porDia.OrderBy(k => k.Key))
        {
            // The day index selects a character of dias, and an entry for a day flagged 'N' is
            // refused.
            if (dias[kv.Key] == 'N')
            {
                error = "" + NombreDia[kv.Key] + "";
                return null;
            }
            // Only days whose entry, exit or meal minutes differ from the base shift are kept.
            if (kv.Value.Item1 != he || kv.Value.Item2 != hs || kv.Value.Item3 != comida)
                distintos.Add(kv.Key + "" + kv.Value.Item1.ToString("") + "" + kv.Value.Item2.ToString("") + "" + kv.Value.Item3);
        }
        // Returns null when every listed day matches the base shift, so nothing redundant is
        // stored.
        return distintos.Count != 0 ? string.Join("", distintos) : null;
    }

    private static string ModoDescanso(string? patron, DateTime? inicio)
    {
        if (patron is null) return "";
        // The double modulo keeps negative offsets non-negative, so a start 7 days before
        // LunesBase gives 0 but 3 days before gives 4.
        if (patron.Length == 7 && inicio.HasValue && ((inicio.Value.Date - LunesBase).Days % 7 + 7) % 7 == 0) return "";
        return "";
    }

    internal static AsistenciaController ParaEmpleado(ControllerContext cc, PersonalFijo personal,
        EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaFija nomina, int expedienteId)
    {
        // A non-positive record id is rejected before any services are resolved.
        if (expedienteId <= 0) throw new ArgumentOutOfRangeException(nameof(expedienteId));
        var sp = cc.HttpContext.RequestServices;
        // Services are taken from the current request, while the payroll context and record id
        // come from the caller.
        return new AsistenciaController(sp.GetRequiredService<IConnectionStringAccessor>(), sp.GetService<ICompanyContext>()!, personal,
            sp.GetRequiredService<Microsoft.Extensions.Configuration.IConfiguration>(), sp.GetRequiredService<ILogger<AsistenciaController>>())
        {
            ControllerContext = cc,
            _empleadoApp = expedienteId,
            _nominaApp = nomina,
        };
    }

    private IActionResult SoloApp() => StatusCode(403, new { ok = false, mensaje = "" });

    private static string TipoTxt(string tipo)
    {
        if (tipo == "") return "";
        if (tipo == "") return "";
        if (tipo == "") return "";
        if (tipo == "") return "";
        return tipo.ToLowerInvariant();
    }

    private static List<string> CodigosDeResumen(string? resumen)
    {
        var codigos = new List<string>();
        if (string.IsNullOrWhiteSpace(resumen)) return codigos;
        try
        {
            // Text that is not valid JSON yields an empty list through the catch below.
            using var doc = JsonDocument.Parse(resumen);
            if (doc.RootElement.TryGetProperty("", out var lista))
            {
                foreach (var item in lista.EnumerateArray())
                {
                    if (item.TryGetProperty("", out var codigo) && codigo.ValueKind == JsonValueKind.String && !string.IsNullOrWhiteSpace(codigo.GetString()))
                        codigos.Add(codigo.GetString()!.Trim());
                }
            }
        }
        catch (JsonException) { }
        // Distinct keeps the first occurrence of each code, in input order.
        return codigos.Distinct().ToList();
    }

    private static List<int> ConceptosDePD(string? pd)
    {
        var conceptos = new List<int>();
        foreach (var linea in (pd ?? "").Replace("\r", "").Split('\n'))
        {
            var l = linea.TrimEnd();
            // A line counts only when longer than four characters and its characters at positions
            // 1 to 3 parse as a positive integer, e.g. "012" gives 12.
            if (l.StartsWith("") && l.Length > 4 && int.TryParse(l.Substring(1, 3).Trim(), out var id) && id > 0)
                conceptos.Add(id);
        }
        return conceptos.Distinct().ToList();
    }
}
