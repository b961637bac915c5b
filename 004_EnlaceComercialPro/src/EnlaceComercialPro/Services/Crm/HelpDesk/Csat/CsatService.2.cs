/*
 * CSAT contracts: an invitation is created per ticket and returned as a string token, then read or
 * answered by that token with a byte rating and an optional comment. A second service sends the
 * survey for a closed ticket.
 */
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Csat;

/// <summary>Encuestas CSAT.</summary>
public interface ICsatService
{
    Task<string> GenerarInvitacionAsync(int idTicket, string? email);
    Task<CsatInvitacion?> ObtenerPorTokenAsync(string token);
    Task<bool> ResponderAsync(string token, byte calificacion, string? comentario);
    Task<CsatInvitacion?> ObtenerPorTicketAsync(int idTicket);
}

/// <summary>Envía la encuesta cuando un ticket se cierra.</summary>
public interface ICsatTriggerService
{
    Task<long> EnviarEncuestaAlCerrarAsync(int idTicket);
}
