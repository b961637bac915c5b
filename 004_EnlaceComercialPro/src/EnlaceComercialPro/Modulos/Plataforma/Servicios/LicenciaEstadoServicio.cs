/*
 * Builds the license status for /api/status and the module list for the navigation bar. The status
 * path refreshes a stale cached license, updates the shared AppStateService flags, may take the
 * client name from the master database, and hides each field by the caller's visibility. The
 * module path reads cached data only, so it never waits on a validation call.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Licencia.Servicios;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Estado tal como lo representa, cada petición, la propia aplicación en
/// ejecución. No se lee de ningún fichero: la entrega la arma este servicio.
/// </summary>
public sealed class LicenciaEstadoServicio
{
    private readonly ILicenseService _lic;
    private readonly IConfiguration _config;
    private readonly AppStateService _estado;

    public LicenciaEstadoServicio(ILicenseService lic, IConfiguration config, AppStateService estado)
    {
        _lic = lic;
        _config = config;
        _estado = estado;
    }

    /// <summary>Versión instalada (la de la propia aplicación, no un fichero aparte).</summary>
    public static string VersionInstalada =>
        typeof(LicenciaEstadoServicio).Assembly.GetName().Version?.ToString(3) ?? "?";

    /// <summary>Lo que /api/status entrega, con la visibilidad ya resuelta.</summary>
    public async Task<object> EstadoAsync(HttpContext http)
    {
        var info = _lic.GetCachedLicense();
        // A validation older than two minutes triggers a fresh one. For example, a check three
        // minutes ago revalidates, while one a minute ago reuses the cache.
        if ((DateTime.Now - info.LastValidated).TotalMinutes > 2)
        {
            info = await _lic.ValidateLicenseAsync();
            // This code only ever sets ForceUpdateRequired to true and never clears it once the
            // installed version is judged unsafe.
            if (ReglasLicenciaEstado.DebeForzarActualizacion(info.ForceUpdate, VersionInstalada,
                info.MinRequiredVersion))
                _estado.ForceUpdateRequired = true;
        }
        // In setup mode the invalid flag keeps its previous value. Otherwise it follows whether
        // the license blocks the portal.
        if (!_estado.IsSetupMode) _estado.IsLicenseInvalid = info.BloqueaPortal;
        var users = await _lic.GetCurrentUserCountAsync();
        var institucion = info.ClientName ?? "";
        // When the rules treat the license name as replaceable, the institution name is read from
        // the master database. Any failure there is swallowed, and the license name is kept.
        if (ReglasLicenciaEstado.PareceNombreDeEquipo(institucion))
        {
            try
            {
                var cs = LicenciaInstitucion.CadenaMaestra(_config.GetConnectionString("DefaultConnection") ?? "");
                if (!string.IsNullOrWhiteSpace(cs))
                {
                    var nombre = await LicenciaInstitucion.LeerDeMaestraAsync(cs);
                    if (!string.IsNullOrWhiteSpace(nombre)) institucion = nombre;
                }
            }
            catch { }
        }

        // Visibility is worked out from authentication, the admin and super-admin roles, setup
        // mode and license validity, and its flags gate the fields below.
        var svis = ReglasLicenciaEstado.Ver(
            http.User?.Identity?.IsAuthenticated == true,
            http.User != null && ReglasLicenciaEstado.EsAdminLicencia(http.User.IsInRole),
            http.User != null && ReglasLicenciaEstado.VeIdentidadLicencia(http.User.IsInRole),
            _estado.IsSetupMode,
            info.IsValid);

        // Fields whose flag is false are sent as null. Validity, remaining time, trial and
        // registration status, the global message and the force-update flag go to every caller.
        // productId falls back to a fixed string when the configuration key is absent.
        return new
        {
            hwid = svis.Hwid ? info.HWID : null,
            isValid = info.IsValid,
            plan = svis.Detalles ? info.Plan : null,
            licenseKey = svis.Admin ? info.LicenseKey : null,
            clientName = svis.Identidad ? institucion : null,
            expiresAt = svis.Detalles ? info.ExpiresAt?.ToString("dd/MM/yy") : null,
            maxUsers = svis.Identidad ? info.MaxUsers : (int?)null,
            maxWorkers = svis.Identidad ? info.MaxWorkers : (int?)null,
            currentUsers = svis.Identidad ? users : (int?)null,
            modules = svis.Detalles ? info.Modules : null,
            daysLeft = info.DaysLeft,
            hoursLeft = info.HoursLeft,
            minutesLeft = info.MinutesLeft,
            isTrial = info.IsTrial,
            requiereRegistro = info.NecesitaRegistro,
            macAddress = svis.Admin ? info.MacAddress : null,
            ipAddress = svis.Admin ? info.IpAddress : null,
            apiUrl = svis.Admin ? info.ApiUrl : null,
            productId = _config[Constants.ConfigKeys.AppVersion] ?? "v2.1.0",
            distributor = svis.Identidad ? info.Distributor : null,
            distributorEmail = svis.Identidad ? info.DistributorEmail : null,
            distributorPhone = svis.Identidad ? info.DistributorPhone : null,
            message = ReglasLicenciaEstado.MostrarMensaje(svis, info.IsValid) ? info.Message : null,
            globalMessage = info.GlobalMessage,
            forceUpdateRequired = _estado.ForceUpdateRequired
        };
    }

    /// <summary>Sólo módulos, para la barra: cache entera, sin red bloqueante.</summary>
    public object EstadoModulos()
    {
        var info = _lic.GetCachedLicense();
        var modSt = _lic.GetModulesStatus();
        // A fallback counts as present when either a DemoMode connection string or a DemoMode
        // setting is non-blank.
        var hayRespaldo = !string.IsNullOrWhiteSpace(_config.GetConnectionString("DemoMode") ?? _config["DemoMode"]);
        var modules = new Dictionary<string, object>();
        foreach (var m in modSt)
            modules[m.Key] = new { available = m.Value, hasFallback = ReglasLicenciaEstado.TieneRespaldo(m.Key, hayRespaldo),
                impactedFeatures = ReglasLicenciaEstado.FuncionesAfectadas(m.Key) };
        // A null cached license gives plan Standard and an invalid license instead of an error.
        return new { plan = info?.Plan ?? "Standard", licenseValid = info?.IsValid ?? false, modules };
    }
}
