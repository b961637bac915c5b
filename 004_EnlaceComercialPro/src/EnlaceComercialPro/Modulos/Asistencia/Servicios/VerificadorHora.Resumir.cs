/*
 * The report of a centre's clocks for VerificadorHora.Evaluar, written from its call in the time
 * endpoint (SynoBex AsistenciaController.Hora.cs): of the kiosks of the centre (all kiosks when no centre
 * is given) the one seen last speaks for the centre; no kiosk gives no report.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class VerificadorHora
{
    public static Reporte? Resumir(
        IEnumerable<(int Id, string Nombre, int? CentroId, string? Activo, int? OffsetMin, int? DesfaseSeg, DateTime? Vista)> relojes,
        int? centroId, DateTime utc, DateTime ahoraServidor)
    {
        var r = relojes.Where(x => centroId == null || x.CentroId == centroId)
            .OrderByDescending(x => x.Vista ?? DateTime.MinValue)
            .Select(x => ((int, string, int?, string?, int?, int?, DateTime?)?)x)
            .FirstOrDefault();
        if (r is not { } k) return null;
        // The clocks list carries no zone name, so the offset speaks for the kiosk's zone.
        return new Reporte(k.Item2, null!, k.Item5, k.Item6, k.Item7);
    }
}
