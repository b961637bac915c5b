/*
 * Holds the shared state and helpers of the accounting-reports controller. One static HttpClient
 * with a ten-second timeout is shared by every request, while the connection accessor, company
 * service and logger arrive per instance through the constructor. Queries read the connection
 * string through a property; InstanceConn derives from it a string for the Galnetec catalog.
 * ArmarSeccion turns per-account amounts into parent-grouped section objects with their totals.
 */
using System.Data;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Contabilidad;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

/// <summary>
/// Emisión de Contabilidad — reportes del sistema financiero (Balanza, Auxiliar y más).
/// </summary>
[Route("api/contabilidad-reportes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_CONTABILIDAD", "MOD_SDK_ERP", "MOD_COMERCIAL")]
[RequiresPermission("Contabilidad.*")]
[EnableRateLimiting("HeavyOpPolicy")]
public partial class ContabilidadReportesController : ControllerBase
{
    // Única instancia HttpClient estática para TODAS las consultas al SAT.
    // Se reutiliza la conexión: evita nuevas conexiones TCP/TLS por consulta.
    private static readonly HttpClient _satQr = new() { Timeout = TimeSpan.FromSeconds(10) };

    private readonly IConnectionStringAccessor _csAccessor;
    private readonly IContabilidadEmpresaService _contab;
    private readonly ILogger<ContabilidadReportesController> _logger;

    /// <summary>Error único cuando no hay empresa de Contabilidad (espejo del frontend).</summary>
    private const string SinEmpresaContable =
        "No hay empresa de Contabilidad disponible: actívala en Administración → Centro de empresas o elígela en el selector de arriba.";

    public ContabilidadReportesController(IConnectionStringAccessor csAccessor,
        ILogger<ContabilidadReportesController> logger,
        IContabilidadEmpresaService contab)
    {
        _csAccessor = csAccessor;
        _contab = contab;
        _logger = logger;
    }

    /// <summary>
    /// Evaluated on every access, so each use asks the accessor again rather than caching a string.
    /// </summary>
    private string _connectionString => _csAccessor.GetConexionIBC();

    /// <summary>
    /// Index 0 is blank so a month number 1–12 indexes directly, e.g. Meses[3] is "Marzo".
    /// </summary>
    private static readonly string[] Meses =
        { "", "Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre" };

    /// <summary>Base de datos SQL simple (letras/dígitos/_), segura para interpolar como Lorlerel{Ej}{Empresa}.</summary>
    private static bool DbNameOk(string s) => !string.IsNullOrEmpty(s) && s.All(c => char.IsLetterOrDigit(c) || c == '_');

    /// <summary>Cambia la base del connection string por la del Galnetec (misma instancia SQL).</summary>
    private string InstanceConn()
    {
        // Only the catalog is replaced; server, credentials and every other setting of the base
        // string are kept.
        var csb = new SqlConnectionStringBuilder(_connectionString);
        csb.InitialCatalog = "Galnetec";
        return csb.ConnectionString;
    }

    /// <summary>
    /// Null or empty yields false; otherwise only the first character, uppercased, is looked up in
    /// the literal.
    /// </summary>
    private static bool EsDeudora(string tipo) =>
        !string.IsNullOrEmpty(tipo) && "GAEF".IndexOf(char.ToUpperInvariant(tipo[0])) >= 0;

    /// <summary>Arma una sección agrupada por cuenta padre, omitiendo las cuentas sin monto.</summary>
    private static (object, double) ArmarSeccion(string sec, Dictionary<string, double> lineMonto,
        Dictionary<string, string> lineSec, Dictionary<string, string> lineGrp, Func<string, string> Nm)
    {
        var grupos = new List<object>();
        double totalSec = 0;
        // Every key of lineMonto must also exist in lineSec and lineGrp, or the dictionary lookup
        // throws; groups come out ordered by parent code.
        foreach (var grp in lineMonto.Keys
                     .Where(k => lineSec[k] == sec)
                     .GroupBy(k => lineGrp[k])
                     .OrderBy(g => g.Key))
        {
            var lineas = new List<object>();
            double totalGrp = 0;
            foreach (var codigo in grp.OrderBy(c => c))
            {
                double monto = lineMonto[codigo];
                // Amounts under half a cent count as zero, e.g. 0.004 is skipped while 0.005 is
                // kept.
                if (Math.Abs(monto) < 0.005) continue;
                lineas.Add(new { codigo, nombre = Nm(codigo), monto });
                totalGrp += monto;
            }
            // A group whose lines were all skipped is dropped entirely, adding nothing to the
            // section total.
            if (lineas.Count == 0) continue;
            grupos.Add(new { codigo = grp.Key, nombre = Nm(grp.Key), total = totalGrp, lineas });
            totalSec += totalGrp;
        }
        // The section total is the sum of kept group totals, e.g. groups of 100 and -20 give 80.
        return (new { grupos }, totalSec);
    }
}
