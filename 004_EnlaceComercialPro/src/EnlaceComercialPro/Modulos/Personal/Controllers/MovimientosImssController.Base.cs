/*
 * The IMSS movements controller's attributes, constructor, fields and shared helpers, moved here
 * unchanged from MovimientosImssController.cs so that the pieces that compile can enter the build
 * while the DISPMAG/IDSE actions of that file stay out.
 */
using System.Text;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Administracion;
using EnlaceComercialPro.Modulos.Administracion.Servicios;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;


/// <summary>
/// API del <b>motor de movimientos al IMSS</b>: configuración del módulo, generación de la <b>DISPMAG</b>,
/// ensayo/presentación en IDSE, acuses, FIEL del módulo y cruce con el archivo <b>SUA</b>.
/// <para>Los datos viven en la <b>conexión de Capital Humano</b> (<c>_cs.GetConexionIBC()</c>).</para>
/// </summary>
[ApiController]
[Route("api/movimientos-imss")]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_SUA", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS" })]
[RequiresPermission(
    "ValidadorSua.Movimientos",
    "Empleados.Alta",
    "Empleados.Expedientes")]
[RequierePersonal]
public partial class MovimientosImssController : ControllerBase
{
    // Supplies both connection strings: the personnel database through GetConexionIBC and the
    // control database through ControlConnectionString, plus the current company and its slug.
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IConfiguration _config;
    private readonly ILogger<MovimientosImssController> _log;
    // Every catch block returns this text with status 500, so exception details reach only the log
    // and never the client.
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    // All three dependencies come from dependency injection and are kept unchanged for the
    // lifetime of the request.
    public MovimientosImssController(IPersonalConnectionAccessor cs, IConfiguration config, ILogger<MovimientosImssController> log)
    { _cs = cs; _config = config; _log = log; }

    /// <summary>Recorta a <paramref name="n"/> caracteres (sin espacios en los extremos); vacío → null.</summary>
    private static string? Recorta(string? s, int n)
    {
        // Blank or whitespace-only input becomes null rather than an empty string, so callers can
        // tell an absent value from a short one.
        if (string.IsNullOrWhiteSpace(s)) return null;
        // Trims first and then cuts, so "  abcdef " with n = 3 yields "abc", and "ab" with n = 3
        // stays "ab".
        return s.Trim().Length > n ? s.Trim().Substring(0, n) : s.Trim();
    }

    // Returns a new, unopened connection on each call, and the caller owns opening and disposing
    // it.
    private SqlConnection Db() => new(_cs.GetConexionIBC());
    // Falls back to "sistema" when there is no authenticated name, so audit and configuration
    // writes always carry a user.
    private string Usuario => User.Identity?.Name ?? "sistema";
    // May be null when there is no connection information, and it is passed through as is to the
    // audit and configuration calls.
    private string? Ip => HttpContext?.Connection?.RemoteIpAddress?.ToString();

    /// <summary>
    /// Permiso de administración del módulo: roles de monitor, administrador o director en el claim de roles,
    /// o el rol ADMINISTRADOR.
    /// </summary>
    private bool PuedeAdministrar()
    {
        // Reads only the first roles claim and treats its value as one string, so several roles
        // packed into that single value are matched by substring.
        var roles = User.FindFirst(EnlaceComercialPro.Authorization.AppClaimTypes.Roles)?.Value ?? "";
        if (roles.Contains("ECP\\MONITOR")
            || roles.Contains("ECP\\ADMINISTRADOR")
            || roles.Contains("ECP\\DIRECTOR"))
            return true;
        // Used only when the roles claim matches none of the three names, as a fallback to the
        // standard role membership check.
        return User.IsInRole("ADMINISTRADOR");
    }

    // Returns the slug from the connection accessor, and that value keys the storage path of the
    // generated files.
    private string SlugEmpresa()
    {
        HttpContext?.RequestServices?.GetService(typeof(EnlaceComercialPro.Services.ICompanyContext));
        // This value is used twice in RaizDispmag: as part of the configuration key and in the
        // default folder when that key is missing.
        return _cs.Slug;
    }

    /// <summary>Raíz de almacenamiento de las DISPMAG: <c>DispmagStorage:{RegionGcs}:{slug}</c> (por entorno; default <c>App_Data/Dispmag/{slug}/</c>).</summary>
    private string RaizDispmag() => Path.GetFullPath(Path.Combine(
        _config[$"DispmagStorage:{EnlaceComercialPro.Modulos.Administracion.ModuleKeys.RegionGcs}:{SlugEmpresa()}"]
        ?? "App_Data/Dispmag/" + SlugEmpresa(), EnlaceComercialPro.Modulos.Administracion.ModuleKeys.RolesSubdir));

    // Lets CruceSua skip the stored procedure entirely when the history tables are not present in
    // the connected database.
    private static Task<bool> TablaAsync(SqlConnection db) => HistorialAltaBajaService.TablasExistentesAsync(db);


    /// <summary>Mapa de la captura → dominio en UN solo sitio (antes de guardar/validar/generar).</summary>
    private static SynoBex.Modulos.Personal.Servicios.MovimientoImss AModelo(MovimientoCaptura d)
        => new()
        {
            RegistroPatronal = d.RegistroPatronal,
            Nss = d.Nss,
            ApellidoPaterno = d.ApellidoPaterno ?? "",
            ApellidoMaterno = d.ApellidoMaterno ?? "",
            Nombre = d.Nombre,
            Sbc = d.Sbc ?? 0,
            TipoTrabajador = d.TipoTrabajador ?? 1,
            TipoSalario = d.TipoSalario ?? 0,
            Jornada = d.Jornada ?? 0,
            Fecha = d.FechaMovimiento,
            Umf = d.Umf ?? "",
            TipoMovimiento = d.TipoMovimiento,
            Guia = d.Guia,
            ClaveTrabajador = d.ClaveTrabajador ?? "",
            Curp = d.Curp ?? "",
            CausaBaja = d.CausaBaja ?? ""
        };
}
