/*
 * Lists, reads, saves and deletes policy plans; listing can be limited to active plans, and a
 * missing plan reads as null.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

/// <summary>Catálogo de planes de póliza.</summary>
public interface IPolizasCatalogoService
{
    Task<IEnumerable<PolizaPlanDto>> ListarAsync(bool soloActivos);
    Task<PolizaPlanDto?> GetAsync(int idPlan);
    Task<int> GuardarAsync(PolizaPlanDto req);
    Task EliminarAsync(int idPlan);
}
