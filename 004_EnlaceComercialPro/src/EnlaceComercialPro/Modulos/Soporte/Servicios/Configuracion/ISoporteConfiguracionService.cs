/*
 * Admin CRUD for support configuration: policy types, the licence catalogue with its product list,
 * and SLA rules, where each save returns the stored Id. The list defaults differ: policy types and
 * catalogue licences default to active entries only, SLA rules to all entries.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Configuracion;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface ISoporteConfiguracionService
{
    // ---- Tipos de póliza ----
    Task<IEnumerable<TipoPolizaDto>> ListarTiposPolizaAsync(bool soloActivos = true);
    Task<int> GuardarTipoPolizaAsync(TipoPolizaDto t);
    Task EliminarTipoPolizaAsync(int id);

    // ---- Catálogo de licencias ----
    Task<IEnumerable<ProductoLicenciaItem>> ListarProductosLicenciaAsync();
    Task<IEnumerable<LicenciaCatalogoDto>> ListarCatalogoLicenciasAsync(bool soloActivos = true);
    Task<int> GuardarCatalogoLicenciaAsync(LicenciaCatalogoDto p);
    Task EliminarCatalogoLicenciaAsync(int id);

    // ---- Reglas SLA ----
    Task<IEnumerable<SlaReglaDto>> ListarReglasSlaAsync(bool soloActivas = false);
    Task<int> GuardarReglaSlaAsync(SlaReglaDto r);
    Task EliminarReglaSlaAsync(int id);
}
