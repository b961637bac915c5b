/*
 * Request shapes for the receivables flow. A partial payment names an existing receipt, or uses id
 * 0 and a customer to start a new one, and can carry per-invoice amounts or a folio filter. An
 * unapplied payment carries only the amount, the customer, the extracted data and the PDF. The
 * grouped receipt is an output shape that pairs a receipt's header with its invoices.
 */
using System.Collections.Generic;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Finanzas.Modelos
{
    public record PagoParcialRequest
    {
        /// <summary>
        /// ID del contra recibo al que se aplicará el pago (0 para crear uno nuevo)
        /// </summary>
        public int IdContraRecibo { get; set; }

        /// <summary>
        /// ID del cliente al que se le aplicará el pago (solo necesario si IdContraRecibo es 0)
        /// </summary>
        public int ClienteId { get; set; }

        /// <summary>
        /// Monto total del pago que se va a distribuir
        /// </summary>
        public decimal Monto { get; set; }

        /// <summary>
        /// Nombre del cliente (requerido solo cuando se crea un nuevo contra recibo)
        /// </summary>
        public string Cliente { get; set; } = null!;

        /// <summary>
        /// Lista opcional para indicar qué montos específicos aplicar a cada factura.
        /// Si está vacía, se aplica automáticamente la lógica de bolsa (specifiedAmount = 0)
        /// </summary>
        public List<DetalleFacturaPago>? Detalles { get; set; }

        /// <summary>
        /// Para aplicar el pago a UNA o VARIAS facturas específicas, puedes indicar el/los folio(s).
        /// Si se envía, sólo se usarán las facturas que coincidan con esos folios.
        /// </summary>
        public List<string>? FacturasFiltradas { get; set; }
        /// <summary>
        /// These start as null! only to satisfy nullable checks, so a body that omits them leaves
        /// them null.
        /// </summary>
        public ExtractedData DatosExtraidos { get; set; } = null!;
        public string PdfBase64 { get; set; } = null!;
        /// <summary>
        /// Kept as raw text and never parsed here, so its format is up to whoever reads it.
        /// </summary>
        public string? FechaPago { get; set; }

        // Confirmation of a partial payment (ContraReciboController.Pagos, confirmar-pago-parcial).
        public long? IdDocumento { get; set; }
        public string? NuevoFolioPago { get; set; }
        public decimal MontoPago { get; set; }
        public decimal MontoAplicar { get; set; }
        public string? ReferenciaPago { get; set; }
        public DateTime? FechaReporte { get; set; }
        public string? RutaComprobante { get; set; }
        public int NumeroPagoParcial { get; set; }
        public decimal MontoPagadoOriginal { get; set; }
        public List<string> Modulos { get; set; } = new();
    }

    public record DetalleFacturaPago
    {
        /// <summary>
        /// Folio de la factura cuyo importe se ajustará
        /// </summary>
        public string Folio { get; set; } = null!;

        /// <summary>
        /// Monto a aplicar SOLO a esta factura. Si es 0, significa "tomar el remanente de la bolsa".
        /// </summary>
        public decimal Total { get; set; }
    }

    /// <summary>
    /// It has no receipt id and no invoice list, so nothing in it links the amount to specific
    /// invoices.
    /// </summary>
    public record PagoSinAplicarRequest
    {
        public decimal Monto { get; set; }
        public int ClienteId { get; set; }
        public string? NombreCliente { get; set; }
        public ExtractedData DatosExtraidos { get; set; }
        public string PdfBase64 { get; set; }
    }
    public record ContraReciboAgrupado
    {
        public int idContraRecibo { get; set; }
        /// <summary>
        /// Typed as object so any date shape passes through unchanged.
        /// </summary>
        public object? fechaCR { get; set; }
        public string planta { get; set; }
        public string cliente { get; set; }
        /// <summary>
        /// Set independently of facturas, and nothing here keeps it equal to their sum.
        /// </summary>
        public decimal totalCR { get; set; }
        public List<FacturaMini> facturas { get; set; }
    }
}
