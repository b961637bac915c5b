/*
 * Email campaign contract: list, get, create and update campaigns, preview a segment, send now or
 * process a queued campaign, report results, and refresh or read the cached fiscal data.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>Campañas de email marketing.</summary>
public interface ICampanasService
{
    Task<IReadOnlyList<CampanaListItem>> ListarAsync();
    Task<CampanaDto?> GetAsync(int id);
    Task<int> CrearAsync(CampanaDto d, string usuario);
    Task ActualizarAsync(CampanaDto d);
    Task<SegmentoPreview> PrevisualizarAsync(FiltroSegmento f);
    Task<EnvioCampanaResult> EnviarAsync(int idCampana, string usuario);
    Task<EnvioCampanaResult> ProcesarEncoladaAsync(int idCampana);
    Task<CampanaReporte> ReporteAsync(int idCampana);
    Task<CacheFiscalInfo> ActualizarCacheFiscalAsync();
    Task<CacheFiscalInfo> CacheFiscalInfoAsync();
}
