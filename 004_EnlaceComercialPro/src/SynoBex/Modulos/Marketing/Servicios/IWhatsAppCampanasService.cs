/*
 * WhatsApp campaign contract: create, update and read campaigns, preview a segment, start a send
 * with EnviarAsync, process one batch per call with ProcesarTandaAsync, and report. Segments use
 * the same FiltroSegmento as email campaigns.
 */
namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>Campañas masivas por WhatsApp: segmento → cola → envío por tandas → reporte.</summary>
public interface IWhatsAppCampanasService
{
    Task<IReadOnlyList<WaCampanaListItem>> ListarAsync();
    Task<WaCampanaDto?> GetAsync(int id);
    Task<int> CrearAsync(WaCampanaDto d, string usuario);
    Task ActualizarAsync(WaCampanaDto d);
    Task<WaSegmentoPreview> PrevisualizarAsync(FiltroSegmento f);
    Task<EnvioWaCampanaResult> EnviarAsync(int idCampana, string usuario);
    Task<EnvioWaCampanaResult> ProcesarTandaAsync(int idCampana);
    Task<WaCampanaReporte> ReporteAsync(int idCampana);
}
