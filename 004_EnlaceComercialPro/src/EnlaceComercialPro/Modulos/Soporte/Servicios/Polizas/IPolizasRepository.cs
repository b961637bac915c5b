/*
 * Data access for support policies: filtered listing, read, save with an optional user, delete,
 * owning company, and DatosEdicionAsync, which returns an unnamed five-part tuple or null.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

/// <summary>Acceso a datos de pólizas de soporte.</summary>
public interface IPolizasRepository
{
    Task<IEnumerable<PolizaSoporte>> ListarAsync(string? estatus, int? idEmpresa, string? soloDe = null, string? empOrigen = null);
    Task<PolizaSoporte?> GetAsync(int id);
    Task<int> GuardarAsync(PolizaReq req, string? usuario = null);
    Task<(decimal?, decimal?, string, DateTime?, DateTime?)?> DatosEdicionAsync(int id);
    Task EliminarAsync(int id);
    Task<int?> EmpresaDeAsync(int id);
}
