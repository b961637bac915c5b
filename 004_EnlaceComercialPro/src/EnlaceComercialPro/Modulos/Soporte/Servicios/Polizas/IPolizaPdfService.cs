/*
 * Builds a policy's PDF and HTML, checks a received HMAC against a policy id, and returns a
 * verification summary with an ok flag and a message.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

/// <summary>PDF de una póliza y su verificación.</summary>
public interface IPolizaPdfService
{
    Task<byte[]> GenerarPdfAsync(int idPoliza);
    Task<string> RenderHtmlAsync(int idPoliza);
    Task<bool> VerificarHmacAsync(int idPoliza, string hmacRecibido);
    Task<(bool Ok, string Mensaje, PolizaVerificacion? Resumen)> ObtenerResumenAsync(int idPoliza);
}
