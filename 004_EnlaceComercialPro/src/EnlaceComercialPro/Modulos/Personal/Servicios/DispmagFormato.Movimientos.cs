/*
 * Names the IMSS movements controller's validation piece calls (MovimientosImssController.Config.cs):
 * the structural check and the file are the ones DispmagFormato already builds (Validar, Archivo).
 */
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class DispmagFormato
{
    public static List<string> ValidarEstructura(this MovimientoImss m) => Validar(m);

    public static string GenerarArchivo(IEnumerable<MovimientoImss> movs) => Archivo(movs);
}
