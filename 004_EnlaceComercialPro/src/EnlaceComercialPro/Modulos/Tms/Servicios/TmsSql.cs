/*
 * Compile-only stand-in for the SQL of TmsService.ConfigGastos (TmsSql). Its contents are not in the source:
 * every member answers "", so the configuration, SCT tariff and expense methods of that piece do not
 * run here.
 */
namespace EnlaceComercialPro.Modulos.Tms.Servicios;

internal static class TmsSql
{
    internal static string ObtenerConfiguracion => "";
    internal static string GuardarConfiguracion => "";
    internal static string InsertarTarifaConEstados => "";
    internal static string ActualizarTarifa => "";
    internal static string InsertarTarifa => "";
    internal static string ActualizarGasto => "";
    internal static string ObtenerGasto => "";
    internal static string ListarGastosOperador => "";
    internal static string ListarGastosViaje => "";
    internal static string ListarTelefonosOperadores => "";
    internal static string EliminarGastoFisico => "";
    internal static string EliminarTarifaFisica => "";
}
