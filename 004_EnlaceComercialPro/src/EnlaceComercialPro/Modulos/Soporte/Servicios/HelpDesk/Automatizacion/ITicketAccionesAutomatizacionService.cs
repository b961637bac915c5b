namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Automatizacion;

/// <summary>
/// Acciones programáticas de ticket invocadas por la capa de AUTOMATIZACIÓN (reglas IF→THEN de
/// Soporte→Disparadores).
/// </summary>
public interface ITicketAccionesAutomatizacionService
{
    /// <summary>Asigna el ticket a un agente por usuario.</summary>
    Task AsignarAgenteAsync(int idTicket, string agente);

    /// <summary>Agrega el tag al campo Tags del ticket (lista "TAG1, TAG2").</summary>
    Task AgregarTagAsync(int idTicket, string tag);

    /// <summary>Escala el nivel del ticket.</summary>
    Task EscalarNivelAsync(int idTicket);
}
