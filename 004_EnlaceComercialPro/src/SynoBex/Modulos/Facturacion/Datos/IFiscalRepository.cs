/*
 * Invoicing data contract: find a sale by folio and total, look up or register a fiscal client by
 * RFC, and get the CFDI paths for a document, where an optional emp value selects the company.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Facturacion.Modelos;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

public interface IFiscalRepository
{
    Task<POS_Venta?> ObtenerVentaPorFolioAsync(int folioId, decimal total, string? emp = null);
    Task<FiscalData?> ObtenerClientePorRFCAsync(string rfc);
    Task<FiscalData?> RegistrarClienteFiscalAsync(FiscalData model, string? emp = null);
    Task<CfdiRutas> ObtenerRutasCFDIAsync(long documentId, string? emp = null);
}
