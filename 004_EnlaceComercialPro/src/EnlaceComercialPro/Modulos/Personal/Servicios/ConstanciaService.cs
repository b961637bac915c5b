using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Movements of the IMSS acknowledgements (constancias) that MovimientosImssService reconciles (written
/// from its callers). The matching is ConciliacionImss's. The layout of a constancia file is not in the
/// source, so MovimientosDeConstancia reads no movement from a file's text.
/// </summary>
public static class ConstanciaService
{
    public static List<MovimientoConstancia> MovimientosDeConstancia(string texto, int id, long lote, DateTime? fecha, string nss) => [];

    public static MovimientoConstancia? EncontrarParaMovimiento(IEnumerable<MovimientoConstancia> enviados, string nss, string tipo, DateTime fecha)
        => ConciliacionImss.Operado(enviados, tipo, nss, fecha);

    /// <summary>The latest rejection of the movement received after the one already recorded (rechazo), if any.</summary>
    public static MovimientoConstancia? EncontrarRechazoParaMovimiento(IEnumerable<MovimientoConstancia> enviados, string nss, string tipo,
        DateTime registro, long? lote, DateTime? rechazo)
    {
        var c = ConciliacionImss.Rechazo(enviados, tipo, nss, registro, lote, null);
        return c != null && rechazo != null && (c.Recepcion ?? DateTime.MaxValue) <= rechazo ? null : c;
    }
}
