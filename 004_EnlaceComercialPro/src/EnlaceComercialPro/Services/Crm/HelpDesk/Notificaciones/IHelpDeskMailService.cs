using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.Configuration;
using MimeKit;
using MailKit.Net.Smtp;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Notificaciones;

/// <summary>
/// Envía correos de HelpDesk.
/// </summary>
public interface IHelpDeskMailService
{
    /// <summary>Envía el resumen del ticket al cerrarlo.</summary>
    Task EnviarResumenCierreAsync(int idTicket);

    /// <summary>Notifica de un mensaje nuevo en el ticket.</summary>
    Task EnviarNotificacionNuevoMensajeAsync(int idTicket, int idMensaje);
}
