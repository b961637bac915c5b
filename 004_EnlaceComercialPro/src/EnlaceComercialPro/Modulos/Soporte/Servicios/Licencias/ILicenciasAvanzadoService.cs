/*
 * Licence operations beyond plain saving: movement history, renewal, transfer to another client,
 * status change with a reason, a product catalogue, certificate upload from a stream, and
 * projected income. Invoices can also extend a licence or be registered against it.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;

/// <summary>Operaciones sobre licencias: movimientos, renovación, transferencia, certificados y facturación.</summary>
public interface ILicenciasAvanzadoService
{
    Task<IEnumerable<LicenciaMovimientoDto>> ListarMovimientosAsync(int idLicencia);
    Task<int> RenovarAsync(int idLicencia, RenovarLicenciaReq req, string usuario);
    Task<int> TransferirClienteAsync(int idLicencia, TransferirLicenciaReq req, string usuario);
    Task CambiarEstatusAsync(int idLicencia, string nuevoEstatus, string motivo, string usuario);
    Task<IEnumerable<LicenciaProductoCatalogoDto>> ListarCatalogoAsync(bool soloActivos);
    Task<string> SubirCertificadoAsync(int idLicencia, Stream contenido, string nombreArchivo, string usuario);
    Task<IngresosLicenciasDto> IngresosProyectadosAsync(string? empOrigen = null);
    Task<bool> ExtenderPorFacturaAsync(int idLicencia, int meses, string referenciaFactura, string usuario);
    /// <summary>
    /// One invoice record spans several licences at once, carrying the quote id and folio together
    /// with lorlerelDocumentId, the invoice folio and empresaLorlerel.
    /// </summary>
    Task<int> RegistrarFacturaAsync(IReadOnlyCollection<int> idsLicencia, int idCotizacion, string folioCotizacion,
        int lorlerelDocumentId, string folioFactura, string empresaLorlerel);
}
