/*
 * Renders quotes to HTML or PDF and previews template configuration without a stored quote.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

/// <summary>Render HTML/PDF de la cotización y vistas previas de su plantilla.</summary>
public interface ICotizacionPdfService
{
    /// <summary>
    /// hashPublico and nonce are optional. vistaCliente also appears on GenerarPdfAsync, so the
    /// HTML and the PDF can render the same client view.
    /// </summary>
    Task<string> RenderHtmlAsync(int idCotizacion, bool interactivo = false, string? hashPublico = null,
        string? nonce = null, bool vistaCliente = false);

    Task<byte[]> GenerarPdfAsync(int idCotizacion, bool vistaCliente = false);

    /// <summary>True si el servidor puede generar el PDF.</summary>
    bool PdfServidorDisponible { get; }

    string PreviewHtml(string configJson);
    string PreviewHtmlTemplate(string htmlTemplate);
    string HtmlEditableAsistida(string configJson);
}
