/*
 * A received CFDI with its concepts as ComprasFlujoController.ImportarCfdiAsync (in the Bitacora piece) stores
 * it, written from that caller in the namespace it names: only the fields it reads.
 */
namespace EnlaceSuite.Shared.DTOS.Compras;

/// <summary>
/// Holds settable properties only. Strings, dates and TipoCambio start as null, while every
/// non-nullable decimal amount starts at 0, so an unset total can't be told apart from a real zero.
/// </summary>
public sealed class CfdiRecibido
{
    public string? Uuid { get; set; }
    public string? RfcEmisor { get; set; }
    public string? RfcReceptor { get; set; }
    public string? RfcPac { get; set; }
    public string? RazonSocial { get; set; }
    public DateTime? FechaEmision { get; set; }
    public DateTime? FechaCertificacion { get; set; }
    public decimal Total { get; set; }
    public decimal SubTotal { get; set; }
    public decimal Descuento { get; set; }
    /// <summary>
    /// Tax amounts are held as separate fields per rate (0, 8, 16) and per kind rather than as a
    /// list, so a rate outside these three has no field of its own.
    /// </summary>
    public decimal Iva0 { get; set; }
    public decimal Iva8 { get; set; }
    public decimal Iva16 { get; set; }
    public decimal Ieps { get; set; }
    public decimal IvaRetenido { get; set; }
    public decimal IsrRetenido { get; set; }
    public string? Version { get; set; }
    public string? Serie { get; set; }
    public string? Folio { get; set; }
    public string? Moneda { get; set; }
    /// <summary>
    /// Nullable, unlike the amounts above, so a document that gives no exchange rate keeps null
    /// instead of 0.
    /// </summary>
    public decimal? TipoCambio { get; set; }
    public string? FormaPago { get; set; }
    public string? MetodoPago { get; set; }
    public string? CondicionesPago { get; set; }
    public string? UsoCfdi { get; set; }
    public string? RegimenFiscalReceptor { get; set; }
    public string? DomicilioFiscalReceptor { get; set; }
    public string? Exportacion { get; set; }
    /// <summary>
    /// Starts as an empty list, so callers can iterate or add without a null check unless something
    /// assigns null to it.
    /// </summary>
    public List<CfdiRecibidoConcepto> Conceptos { get; set; } = new();
}

/// <summary>
/// One line item of the document. As in the header, its amounts default to 0 and its text fields to
/// null.
/// </summary>
public sealed class CfdiRecibidoConcepto
{
    public decimal Cantidad { get; set; }
    public string? Unidad { get; set; }
    public string? NoIdentificacion { get; set; }
    public string? Descripcion { get; set; }
    public decimal ValorUnitario { get; set; }
    public decimal Importe { get; set; }
    public decimal Descuento { get; set; }
    /// <summary>
    /// Nullable unlike the amounts around it, so an unstated rate stays distinct from a 0 percent
    /// rate.
    /// </summary>
    public decimal? IvaPorcentaje { get; set; }
    public string? ClaveProdServ { get; set; }
    public string? ClaveUnidad { get; set; }
    /// <summary>
    /// Transferred and withheld amounts per line match the header's withheld fields, but
    /// IepsRetenido has no header counterpart.
    /// </summary>
    public decimal IvaTrasladado { get; set; }
    public decimal IepsTrasladado { get; set; }
    public decimal IvaRetenido { get; set; }
    public decimal IsrRetenido { get; set; }
    public decimal IepsRetenido { get; set; }
    public string? ObjetoImp { get; set; }
}
