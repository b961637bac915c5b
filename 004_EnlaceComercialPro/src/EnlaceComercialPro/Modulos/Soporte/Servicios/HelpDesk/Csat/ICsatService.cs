/*
 * Customer satisfaction contract: generate an invitation for a ticket, let the anonymous portal
 * read it by token and answer it once, and confirm a solution either through the client's token or
 * by an agent on the client's behalf.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface ICsatService
{
    /// <summary>
    /// Returns a string rather than an Id; the email is optional.
    /// </summary>
    Task<string> GenerarInvitacionAsync(int idTicket, string? email);

    /// <summary>Invitación por token (portal anónimo). Null si el token no existe.</summary>
    Task<CsatInvitacion?> ObtenerPorTokenAsync(string token);

    /// <returns>false si ya estaba respondida (token de un solo uso).</returns>
    Task<bool> ResponderAsync(string token, byte calificacion, string comentario);

    /// <summary>Invitación por ticket (panel interno administrativo).</summary>
    Task<CsatInvitacion?> ObtenerPorTicketAsync(int idTicket);

    Task<bool> ConfirmarSolucionAsync(string token, bool aceptado, byte? calificacion, string texto);

    /// <summary>Confirmación a mano por un agente cuando el cliente ya confirmó de viva voz — misma mecánica que ConfirmarSolucionAsync pero actor = agente logueado, no el cliente.</summary>
    Task<bool> ConfirmarPorAgenteAsync(int idTicket, string usuario);
}
