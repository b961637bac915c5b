/*
 * Shared resolution of the policy and licences that a ticket's work is attributed to, going from
 * the ticket or prospect to its CRM company; most lookups take the optional soloDe scope.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

/// <summary>
/// Póliza/licencia RESUELTAS de un ticket — la lógica de resolución de "a qué
/// póliza/licencia se anuncia y se consume la atención", compartida por todo consumidor.
/// </summary>
public interface IPolizaLicenciaService
{
    /// <summary>
    /// Returns at most one active policy, or null when none resolves.
    /// </summary>
    Task<PolizaTicketItem?> ObtenerPolizaActivaPorTicketAsync(int idTicket, string? soloDe = null);

    /// <summary>Empresa CRM del ticket — null si el ticket no existe o no está vinculado a prospecto.</summary>
    Task<int?> EmpresaDelTicketAsync(int idTicket);

    /// <summary>Licencias activas de la empresa de un ticket.</summary>
    Task<IReadOnlyList<LicenciaTicketItem>> ListarLicenciasPorTicketAsync(int idTicket, string? soloDe = null);

    /// <summary>
    /// Unlike its neighbours, this takes soloDe without a default, so callers must state the scope
    /// explicitly.
    /// </summary>
    Task<bool> ProspectoPerteneceAsync(int idProspecto, string? soloDe);

    /// <summary>
    /// Licencias activas de la empresa CRM de un prospecto dado.
    /// </summary>
    Task<IReadOnlyList<LicenciaTicketItem>> ListarLicenciasPorProspectoAsync(int idProspecto, string? soloDe = null);
}
