/*
 * Contract for moving a prospect to another stage, with an optional close reason, a manager flag,
 * a default loss reason and a switch for firing the trigger. It also reads one prospect's stage
 * history and runs bulk actions, which take the same optional soloDe and empOrigen filters as the
 * pipeline listing.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface IPipelineAvanzadoService
{
    Task<CambioEtapaResultado> CambiarEtapaAsync(int idProspecto, string nuevaEtapa, string usuario, int? idMotivoCierre = null, bool esGerente = false, bool motivoPerdidaPorDefecto = false, bool dispararTrigger = true);
    Task<IEnumerable<EtapaHistorialDto>> HistorialAsync(int idProspecto);
    Task<int> AccionMasivaAsync(BulkAccionReq req, string usuario, string? soloDe = null, string? empOrigen = null);
}
