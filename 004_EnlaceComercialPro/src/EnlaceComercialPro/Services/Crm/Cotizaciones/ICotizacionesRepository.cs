using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Cotizaciones;

public interface ICotizacionesRepository
{
    Task<IEnumerable<Cotizacion>> ListarAsync(string? estatus, string? texto);
    Task<CotizacionDetalle?> GetDetalleAsync(int id);
    /// <summary>Crea o actualiza (Id=0 crea). Retorna el id guardado. El subtotal/impuesto/total se recalculan.</summary>
    Task<int> GuardarAsync(CotizacionReq req, string usuario);
    Task EliminarAsync(int id);
    /// <summary>
    /// The new status is a free string that the signature does not constrain.
    /// </summary>
    Task CambiarEstatusAsync(int id, string nuevoEstatus);
}
