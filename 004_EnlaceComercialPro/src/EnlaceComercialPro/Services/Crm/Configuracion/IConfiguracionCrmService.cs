/*
 * Maintains the CRM catalogues: stages, closing reasons, activity templates and policy types, each
 * with list, save and delete, plus a read-only list of license products. The list methods default
 * to active rows only, and closing reasons can also be filtered by an optional type string.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Configuracion;

public interface IConfiguracionCrmService
{
    // Etapas
    Task<IEnumerable<EtapaCrmDto>> ListarEtapasAsync(bool soloActivas = true);
    Task<int> GuardarEtapaAsync(EtapaCrmDto e);
    Task EliminarEtapaAsync(int id);

    // Motivos de cierre
    Task<IEnumerable<MotivoCierreDto>> ListarMotivosAsync(string? tipo = null, bool soloActivos = true);
    Task<int> GuardarMotivoAsync(MotivoCierreDto m);
    Task EliminarMotivoAsync(int id);

    // Plantillas de actividad
    Task<IEnumerable<PlantillaActividadDto>> ListarPlantillasActividadAsync(bool soloActivas = true);
    Task<int> GuardarPlantillaActividadAsync(PlantillaActividadDto p);
    Task EliminarPlantillaActividadAsync(int id);

    // Tipos de póliza
    Task<IEnumerable<TipoPolizaDto>> ListarTiposPolizaAsync(bool soloActivos = true);
    Task<int> GuardarTipoPolizaAsync(TipoPolizaDto t);
    Task EliminarTipoPolizaAsync(int id);

    // Catálogo de productos de licencia
    Task<IEnumerable<ProductoLicenciaItem>> ListarProductosLicenciaAsync();
}
