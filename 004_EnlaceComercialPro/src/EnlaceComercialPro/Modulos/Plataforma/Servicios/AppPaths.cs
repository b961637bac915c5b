/*
 * Where the integration credentials are kept: the machine's local settings file, the one the host
 * loads as configuration (EnlaceConstantes.RutaAppSettingsLocal), and its folder. Written from its
 * caller, CredencialesIntegracion.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class AppPaths
{
    public static string AppSettingsGoogleCalendar => EnlaceConstantes.RutaAppSettingsLocal();

    public static string ConfigDirectory => Path.GetDirectoryName(AppSettingsGoogleCalendar)!;
}
