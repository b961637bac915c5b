using System.Net.Http;
using System.Net.Http.Json;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Playwright;
using QRCoder;
using Scriban;


namespace EnlaceComercialPro.Services.Crm.Cotizaciones;

/// <summary>Genera el PDF de una cotización: plantilla Scriban + Playwright (Chromium headless).</summary>
public interface ICotizacionPdfService
{
    /// <summary>
    /// Exposes the rendered HTML separately from the PDF bytes, so template output can be inspected
    /// on its own.
    /// </summary>
    Task<string> RenderHtmlAsync(int idCotizacion);
    Task<byte[]> GenerarPdfAsync(int idCotizacion);
}
