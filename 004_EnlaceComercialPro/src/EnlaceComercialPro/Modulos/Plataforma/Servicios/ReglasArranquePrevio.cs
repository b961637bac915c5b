// Reglas puras del arranque previo: comandos de instalación del servicio,
// ocultar la consola, URLs forzadas y origen de la configuración.
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ReglasArranquePrevio
{
    /// <summary>
    /// The values follow the priority order of OrigenConfiguracion, and Ninguno means none of the
    /// four sources exists.
    /// </summary>
    public enum OrigenConfig { YaExiste, LocalAppData, JuntoAlExe, AppsettingsBase, Ninguno }

    // Segundos de la consulta corta a SQL.
    public const int SegundosConsultaSql = 90;
    public const string UrlHttpForzada = "http://127.0.0.1:7279";
    public const string MarcaServicioInstalado = "web_service_installed.flag";

    // Comandos sc que reinstalan el servicio web y, si hay ejecutable de
    // vigilancia, también el servicio watchdog.
    public static string ComandosServicio(string webExe, string? sdkExe)
    {
        // The steps are joined with cmd's unconditional '&', so a failed stop or delete on a
        // missing service does not prevent the create, and '>nul 2>&1' hides their output. The
        // escaped quotes keep an executable path with spaces intact inside binPath. The failure
        // actions restart after 5000 ms, the failure count resets after 86400 seconds, and
        // failureflag 1 also applies the actions to non-crash failures.
        var s = $"sc stop {ServiceCore.ServiceName} >nul 2>&1 & sc delete {ServiceCore.ServiceName} >nul 2>&1 & " +
                $"sc create {ServiceCore.ServiceName} binPath= \"\\\"{webExe}\\\" --servicio\" start= auto >nul & " +
                $"sc failure {ServiceCore.ServiceName} reset= 86400 actions= restart/5000/restart/5000/restart/5000 >nul & " +
                $"sc failureflag {ServiceCore.ServiceName} 1 >nul";
        if (sdkExe != null)
            s += $" & sc stop {ServiceCore.WatchdogServiceName} >nul 2>&1 & " +
                 $"sc delete {ServiceCore.WatchdogServiceName} >nul 2>&1 & ping -n 4 127.0.0.1 >nul & " +
                 $"sc create {ServiceCore.WatchdogServiceName} binPath= \"\\\"{sdkExe}\\\" --watchdog\" start= auto >nul & " +
                 $"sc failure {ServiceCore.WatchdogServiceName} reset= 86400 actions= restart/10000/restart/30000/restart/60000 >nul 2>&1";
        return s;
    }

    // La consola se oculta solo si no viene ninguno de los dos argumentos.
    public static bool OcultarConsola(string[] args) =>
        !args.Contains("--servicio") && !args.Contains("--watchdog");

    // Si las URLs actuales piden HTTPS se fuerza la URL HTTP local; si no,
    // no se toca nada.
    public static string? UrlsForzadas(string? urlsActuales) =>
        urlsActuales != null && urlsActuales.Contains("https")
            ? UrlHttpForzada
            : null;

    /*
<summary>
Origen de la configuración, en este orden: la que ya existe, la de
LocalAppData, la que está junto al ejecutable y el appsettings base.
    </summary>
*/
    public static OrigenConfig OrigenConfiguracion(
        bool existeNueva, bool existeLocalAppData, bool existeJuntoAlExe, bool existeBase) =>
        existeNueva      ? OrigenConfig.YaExiste
        : existeLocalAppData ? OrigenConfig.LocalAppData
        : existeJuntoAlExe   ? OrigenConfig.JuntoAlExe
        : existeBase         ? OrigenConfig.AppsettingsBase
        : OrigenConfig.Ninguno;
}
