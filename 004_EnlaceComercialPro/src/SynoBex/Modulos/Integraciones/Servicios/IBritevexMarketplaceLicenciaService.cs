/*
 * Contract that queries a license's state by serial, optionally for a product id, and supports
 * cancellation.
 */
using EnlaceComercialPro.Modulos.Integraciones.Modelos;

namespace EnlaceComercialPro.Modulos.Integraciones.Servicios;

public interface IBritevexMarketplaceLicenciaService
{
    Task<EstadoLicenciaBritevex> ConsultarAsync(string serie, int? productoId = null, CancellationToken ct = default);
}
