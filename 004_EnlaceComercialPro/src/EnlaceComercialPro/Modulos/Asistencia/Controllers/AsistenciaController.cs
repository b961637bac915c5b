/*
 * Declares one part of a partial attendance controller served under api/rrhh/asistencia. Every
 * action must pass the "Interno" policy and the permission and personnel attributes. This part
 * holds the injected services, fixed limits and labels, and a helper that finds the Monday of a
 * date's week.
 */
using System.Text.Encodings.Web;
using System.Text.Json;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Dapper;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Calendar.v3;
using Google.Apis.Calendar.v3.Data;
using Google.Apis.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Scriban;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Microsoft.Playwright;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

[Route("api/rrhh/asistencia")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Asistencia", "Empleados.AsistenciaConfig")]
[RequierePersonal]
public partial class AsistenciaController : ControllerBase
{
    public const int IdOrigenBritevex = -1;

    private readonly IConnectionStringAccessor _cs;
    private readonly ICompanyContext _empresa;
    private readonly IPersonalContext _personal;
    private readonly IConfiguration _config;
    private readonly ILogger<AsistenciaController> _log;
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";
    /// <summary>
    /// Unlike the injected fields above, these two are not readonly, so they can change after
    /// construction.
    /// </summary>
    private int _empleadoApp;
    private INominaCompanyContext _nominaApp;
    public const int MaxPendientesApp = 8;
    public const int SemanasApp = 12;
    private const int ReporteMaxDias = 366;
    private const int MaxFotoRostro = 2097152;
    private const string CentroMatriz = "MATRIZ";
    private const string NombrePrimerTurno = "Primer turno";
    private const string SinDepto = "(Sin departamento)";

    /// <summary>
    /// Returns midnight of the Monday on or before f. DayOfWeek counts from Sunday as 0, so adding
    /// 6 and taking mod 7 gives the number of days since Monday. Wednesday (3) goes back 2 days,
    /// Sunday (0) goes back 6, and Monday (1) goes back 0. Date drops the time of day before the
    /// subtraction.
    /// </summary>
    public static DateTime Lunes(DateTime f)
    {
        return f.Date.AddDays(-(((int)f.DayOfWeek + 6) % 7));
    }
}
