/*
 * Flat record for one receivable invoice: document identity, customer, totals and balance. It also
 * carries optional fields describing the invoice's payment link, payment registration,
 * cancellation state and linked payment receipt, so one row can drive a collection screen.
 */
namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

/// <summary>
/// Una factura de cobranza (CxC) proveniente del SP ws_MP_FacturasCobrables,
/// más columnas agregadas por el Dapper después de la ejecución:
///     CobroId, CobroEstado, InitPoint, MontoPagado, FechaPago.
/// </summary>
public class MpFacturaCobrable
{
    public int DocumentID { get; set; }
    public string DocFolio { get; set; } = "";
    public DateTime? DateDocument { get; set; }
    public string BusinessEntityName { get; set; } = "";
    public string RFC { get; set; } = "";
    public decimal Total { get; set; }
    public decimal TotalPaid { get; set; }
    /// <summary>
    /// Balance is its own stored value, not computed here from Total and TotalPaid, so it is
    /// whatever the source supplied.
    /// </summary>
    public decimal Balance { get; set; }
    public string UUID { get; set; } = "";
    public string Currency { get; set; } = "";

    // === Agregados por el Manager (no vienen del SP) ===
    public int? CobroId { get; set; }
    /// <summary>
    /// These are nullable and unset by default, so an invoice with no payment link leaves them
    /// null.
    /// </summary>
    public string? CobroEstado { get; set; }
    public string? InitPoint { get; set; }
    public decimal? MontoPagado { get; set; }
    public DateTime? FechaPago { get; set; }
    public DateTime? CobroCreado { get; set; }

    /// <summary>
    /// Unlike the nullable fields around it, this flag is never null and reads false unless set.
    /// </summary>
    public bool CancelacionEnProceso { get; set; }
    public long? FinancialOperationID { get; set; }
    public string? RegistroEstado { get; set; }
    public string? RegistroError { get; set; }

    // RepFolio: del REP (PAGO) provisionado contra el CFDI.
    public string? RepFolio { get; set; }
    // Método SAT del CFDI origen ("PUE"/"PPD"); el REP sigue su comportamiento.
    public string? MetodoPagoSat { get; set; }
}
