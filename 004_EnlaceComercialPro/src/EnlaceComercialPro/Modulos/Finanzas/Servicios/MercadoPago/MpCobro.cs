/*
 * Plain data record for one payment link generated for an invoice: which invoice it collects, the
 * requested amount and currency, the link's state, and the payment details that stay empty until a
 * payment is confirmed.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

/// <summary>
/// Registro interno de un cobro generado por el sistema (un link de pago vía MP).
/// Se crea al generar un cobro y se actualiza al recibir el webhook de confirmación o al cancelarlo.
/// ExternalReference siempre corresponde al DocumentID del CFDI al que se enlaza el cobro.
/// </summary>
public class MpCobro
{
    public int Id { get; set; }
    public int DocumentID { get; set; }
    public string Uuid { get; set; } = "";
    public string Folio { get; set; } = "";
    public string Cliente { get; set; } = "";
    public string Rfc { get; set; } = "";
    public decimal Monto { get; set; }
    /// <summary>
    /// A record created without a currency is taken as MXN.
    /// </summary>
    public string Moneda { get; set; } = "MXN";
    /// <summary>
    /// These three are nullable, yet a new instance starts them as empty strings, so readers should
    /// treat both null and empty as absent.
    /// </summary>
    public string? PreferenceId { get; set; } = "";
    public string? ExternalReference { get; set; } = "";
    public string? InitPoint { get; set; } = "";
    public string Estado { get; set; } = "PENDIENTE";   // PENDIENTE, PAGADO, CANCELADO, ERROR

    // Datos del pago devuelto por MP al recibir el webhook
    public long? PaymentId { get; set; }
    /// <summary>
    /// These default to null, so a fresh record carries no payment data until confirmation fills
    /// them.
    /// </summary>
    public string? PaymentStatus { get; set; }
    public string? MetodoPago { get; set; }
    public decimal? MontoPagado { get; set; }
    public DateTime? FechaPago { get; set; }
}
