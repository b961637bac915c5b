using System.Net.Http;
using System.Net.Mail;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Resumen;

/// <summary>
/// Genera y envía el resumen de un ticket.
/// </summary>
public interface IHelpDeskResumenService
{
    /// <summary>
    /// The outcome comes back through ok and msg, so check ok before treating the summary as sent.
    /// </summary>
    Task<(bool ok, string msg)> EnviarAsync(int idTicket, EnviarResumenReq req, string usuario);
}
