using System.Net.Http.Json;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Serialization;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Ia;

/// <summary>Capa IA del HelpDesk: clasificación y sugerencia de respuesta.</summary>
public interface IHelpDeskIaService
{
    /// <summary>Clasifica un ticket usando IA.</summary>
    Task<IaClasificacionResp> ClasificarAsync(int idTicket);

    /// <summary>Genera un borrador de respuesta para el agente.</summary>
    Task<string> SugerirRespuestaAsync(int idTicket);
}
