/*
 * The movements of a downloaded IDSE batch file (written from ExpedientesMovimientosImssController
 * and IdseTareas). The layout of the batch file is not in the source, so Parsear reads no movement
 * from it: the receipt of a batch is then never served for an employee.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class LoteMovimientosImss
{
    public static List<MovimientoConstancia> Parsear(string contenido, int loteId, long lote, string? folio, DateTime? recepcion) => [];
}
