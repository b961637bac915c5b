/*
 * Data access for licences: filtered listing, read, save, delete, licences close to expiry, owning
 * company, invoices, and two duplicate checks.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;
using Licencia = EnlaceComercialPro.Modulos.Soporte.Modelos.Licencia;

/// <summary>Acceso a datos de licencias.</summary>
public interface ILicenciasRepository
{
    Task<IEnumerable<Licencia>> ListarAsync(string? estatus, int? idEmpresa, string? texto,
        string? soloDe = null, string? empOrigen = null);
    Task<Licencia?> GetAsync(int id);
    Task<int> GuardarAsync(LicenciaReq req, string usuario);
    Task EliminarAsync(int id);
    Task<IEnumerable<Licencia>> ProximasAVencerAsync(int diasUmbral, string? empOrigen = null);
    Task<int?> EmpresaDeAsync(int id);
    /// <summary>
    /// Both duplicate checks accept excludeId, so a record being edited can be left out of its own
    /// match; the global check takes only the serial number.
    /// </summary>
    Task<bool> ExisteDuplicadoAsync(int idEmpresa, int? idProductoCatalogo, string producto, string numeroSerie, int? excludeId);
    Task<IEnumerable<LicenciaFacturaDto>> FacturasDeAsync(int idLicencia);
    Task<bool> ExisteSerieGlobalAsync(string numeroSerie, int? excludeId);
}
