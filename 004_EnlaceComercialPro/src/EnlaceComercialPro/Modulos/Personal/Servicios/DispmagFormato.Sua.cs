/*
 * Names the SUA-package piece of the IMSS movements controller (MovimientosImssController.PaqueteSua.cs)
 * calls, written from that caller and joined to where the work is already built: the SUA import
 * records are SuaImportFormato's (worker, affiliation, movement, file), and "already in the SUA"
 * is MovimientosImssService.EstaEnSua.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class DispmagFormato
{
    public static bool YaRegistradoEnSua(SuaDatos sua, string nss, string tipo, DateTime fecha) =>
        MovimientosImssService.EstaEnSua(sua, nss, tipo, fecha);

    public static string LineaAsegurado(SuaTrabajadorNuevo t) => SuaImportFormato.RenglonTrabajador(t);

    public static string LineaAfiliacion(SuaTrabajadorNuevo t) => SuaImportFormato.RenglonAfiliatorio(t);

    public static string LineaMovimiento(string registroPatronal, string nss, string tipo, DateTime fecha, decimal sdi) =>
        SuaImportFormato.RenglonMovimiento(registroPatronal, nss, tipo, fecha, sdi);

    public static string UnirLineas(IEnumerable<string> lineas) => SuaImportFormato.Archivo(lineas);
}
