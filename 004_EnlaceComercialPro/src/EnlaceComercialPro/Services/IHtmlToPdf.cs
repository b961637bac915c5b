/*
 * Renders HTML to PDF bytes with optional PdfOpciones, and exposes ServidorDisponible so callers
 * can check availability.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface IHtmlToPdf
    {
        Task<byte[]> RenderAsync(string html, PdfOpciones? opts = null);
        bool ServidorDisponible { get; }
    }
}
