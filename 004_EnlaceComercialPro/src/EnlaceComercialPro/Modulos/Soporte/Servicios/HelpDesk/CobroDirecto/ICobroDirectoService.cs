/*
 * Contract for hourly direct billing: a ticket-creation hook that may generate and link a quote,
 * plus reading and saving its configuration, with the saving user passed along.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.CobroDirecto;

/// <summary>
/// Contrato del módulo Cobro Directo por horas — presupuesto
/// automático al crear un ticket con violación de SLA.
/// </summary>
public interface ICobroDirectoService
{
    /// <summary>
    /// Si aplica, genera una cotización y la vincula al ticket.
    /// No-op si no aplica o si ya existe la vinculación.
    /// </summary>
    Task GenerarCotizacionSiAplicaAsync(int idTicket, string usuario);

    Task<CobroDirectoConfig> GetConfigAsync();

    Task GuardarConfigAsync(CobroDirectoConfig cfg, string usuario);
}
