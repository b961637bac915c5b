/*
 * Ticket attachments: list them per ticket, store a stream with its name, content type and
 * optional message and uploader, and fetch a path with metadata for download, or null.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Adjuntos;

public interface IAdjuntosService
{
    Task<IReadOnlyList<AdjuntoItem>> ListarPorTicketAsync(int idTicket);
    Task<int> GuardarAsync(int idTicket, int? idMensaje, string nombreOriginal, string contentType, System.IO.Stream contenido, string? subidoPor);
    Task<(string ruta, AdjuntoItem meta)?> ObtenerParaDescargaAsync(int idAdjunto);
}
