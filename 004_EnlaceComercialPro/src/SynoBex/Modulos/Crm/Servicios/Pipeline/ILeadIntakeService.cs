/*
 * Contract for capturing a lead: one call takes a LeadIntakeDatos and returns a
 * LeadIntakeResultado.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface ILeadIntakeService
{
    Task<LeadIntakeResultado> CapturarAsync(LeadIntakeDatos datos);
}
