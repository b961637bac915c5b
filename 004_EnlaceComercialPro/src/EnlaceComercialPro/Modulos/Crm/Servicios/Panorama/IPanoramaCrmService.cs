using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Panorama;

/// <summary>
/// Panorama profesional del CRM. Tablero visual de vida comercial:
/// embudo por estatus CRM y por categoría, comparación del periodo,
/// forecast del trimestre, mapa geográfico y agenda — todo sobre los mismos
/// datos del CRM y respetando usuario/rol.
/// </summary>
public interface IPanoramaCrmService
{
    /// <summary>
    /// Datos del panorama. El comparativo vs el periodo anterior es momentum
    /// comercial (actividades + cierres + forecast) y NO exige que cada
    /// prospecto traiga fecha de <c>NuevaSolucion_CRM_Prospecto_Fechas</c>.
    /// </summary>
    Task<PanoramaCrmData> GetPanoramaAsync(PanoramaScope scope, int dias);
}
