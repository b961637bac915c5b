/*
 * Ticket attachment contract: list by ticket, save a stream with an optional message link and
 * uploader, and get a file path plus metadata for download, or null.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface IAdjuntosService
{
    Task<IReadOnlyList<AdjuntoItem>> ListarPorTicketAsync(int idTicket);
    Task<int> GuardarAsync(int idTicket, int? idMensaje, string nombreOriginal, string? contentType, Stream contenido, string? subidoPor);
    Task<(string Ruta, AdjuntoItem Item)?> ObtenerParaDescargaAsync(int idAdjunto);
}
