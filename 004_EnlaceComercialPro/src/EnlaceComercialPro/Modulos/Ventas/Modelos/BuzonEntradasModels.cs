/*
 * Plain data models for an inbox of incoming purchase orders. A summary row holds a tracking
 * object that counts the order's invoices by stage and carries the amount invoiced and the balance
 * left. The detail model extends that summary with lines, tax options, CFDI settings, an activity
 * log and the linked invoices. The classes hold no logic beyond two computed properties, a line
 * balance and a liveness flag, so callers must fill every stored count and amount themselves.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

 /* Seguimiento de la OC: cuántas facturas lleva, en qué etapa va y qué saldo queda. */
 public class BuzonSeguimientoResumen
 {
  /* Etapa: lista | borrador | emitida | enviada | cobrada | cancelada */
  public string Etapa { get; set; } = "lista";
  /// <summary>
  /// Nothing here keeps the per-stage counters below summing to this total, so whoever fills the
  /// object has to keep them consistent.
  /// </summary>
  public int Facturas { get; set; }
  public int Borradores { get; set; }
  public int Timbradas { get; set; }
  public int Enviadas { get; set; }
  public int Cobradas { get; set; }
  public int Canceladas { get; set; }
  public decimal TotalFacturado { get; set; }
  /// <summary>
  /// The balance is stored as given and is not derived from TotalFacturado in this class.
  /// </summary>
  public decimal Saldo { get; set; }
  public long DocumentId { get; set; }
  public string? Folio { get; set; }
  public string? Serie { get; set; }
 }

 /* Resumen para la lista del buzón */
 public class BuzonEntradaResumen
 {
  public int IdEntrante { get; set; }
  public string NumeroOC { get; set; }
  public string Requisicion { get; set; }
  public DateTime? FechaOC { get; set; }
  public string RfcCliente { get; set; }
  public string NombreCliente { get; set; }
  public int? BusinessEntityID { get; set; }
  public string Moneda { get; set; }
  public decimal? Total { get; set; }
  public bool Cuadra { get; set; }
  /// <summary>
  /// Estado defaults to an empty string rather than null. The other string properties stay null
  /// unless they are set.
  /// </summary>
  public string Estado { get; set; } = "";
  public int? IdDuplicadoDe { get; set; }
  public string Origen { get; set; }
  public string ArchivoNombre { get; set; }
  public int Renglones { get; set; }
  public string CreadoPor { get; set; }
  public DateTime CreadoEn { get; set; }
  public string RemitenteCorreo { get; set; }
  /// <summary>
  /// No default is set, so Seguimiento is null unless it is populated, and readers must check for
  /// that.
  /// </summary>
  public BuzonSeguimientoResumen Seguimiento { get; set; }
 }

 /// <summary>
 /// The detail inherits every summary field, so a detail object can be used wherever the summary
 /// type is expected.
 /// </summary>
 public class BuzonEntradaDetalle : BuzonEntradaResumen
 {
  public string FechaOCTexto { get; set; }
  public string NombreClienteLorlerel { get; set; }
  public decimal? Subtotal { get; set; }
  public decimal? Descuento { get; set; }
  public decimal? IvaPorcentaje { get; set; }
  public decimal? Iva { get; set; }
  public string Observaciones { get; set; }
  public string MotivoRechazo { get; set; }
  public long? IdFacturaGenerada { get; set; }
  public string FolioFactura { get; set; }
  /// <summary>
  /// The list properties start empty so callers can add items without null checks. Cfdi is not
  /// initialized and stays null until assigned.
  /// </summary>
  public List<BuzonLineaDetalle> Lineas { get; set; } = new();
  public BuzonCfdi Cfdi { get; set; }
  public List<BuzonImpuestoOpcion> Impuestos { get; set; } = new();
  public int? ImpuestoSugeridoId { get; set; }
  public string ImpuestoOrigen { get; set; }
  public List<BuzonBitacora> Bitacora { get; set; } = new();
  public List<BuzonFacturaSeguimiento> Facturas { get; set; } = new();
  public string AsuntoCorreo { get; set; }
  public bool SaldoCerrado { get; set; }
  public string CierreMotivo { get; set; }
  public string CierrePor { get; set; }
  public DateTime? CierreEn { get; set; }
 }

 public class BuzonLineaDetalle : OcLinea
 {
  public int? ProductID { get; set; }
  public bool Sugerido { get; set; }
  public string SugeridoPor { get; set; }
  public bool Aproximado { get; set; }
  public int? Confianza { get; set; }
  public decimal? UltimoPrecio { get; set; }
  public string UltimoPrecioFolio { get; set; }
  public DateTime? UltimoPrecioFecha { get; set; }
  public decimal? PrecioPactado { get; set; }
  public string ProductoClave { get; set; }
  public string ProductoNombre { get; set; }
  /// <summary>
  /// CantidadFacturada and Saldo are stored values here, unlike BuzonSaldoLinea, which computes its
  /// balance.
  /// </summary>
  public decimal CantidadFacturada { get; set; }
  public decimal Saldo { get; set; }
  public string? ReqPartsNumber { get; set; }
  public string? Sku { get; set; }
  public string? Modelo { get; set; }
  public string? Estado { get; set; }
  public bool? HomologOk { get; set; }
  public string? HomologNota { get; set; }
 }

 /* Saldo de una línea: cuánto de la cantidad ya quedó cubierto. */
 public class BuzonSaldoLinea
 {
  public int Linea { get; set; }
  public decimal Cantidad { get; set; }
  public decimal Facturada { get; set; }
  /// <summary>
  /// The difference is rounded to two decimals and floored at zero. For example, 10 minus 3.333
  /// gives 6.67, and 10 minus 12.5 gives 0 instead of a negative balance.
  /// </summary>
  public decimal Saldo => Math.Max(0, Math.Round(Cantidad - Facturada, 2));
 }

 public class BuzonCfdi
 {
  /// <summary>
  /// These defaults apply to any instance created without explicit values.
  /// </summary>
  public string Metodo { get; set; } = "PUE";
  public string Forma { get; set; } = "99";
  public string Uso { get; set; } = "G03";
  public string Origen { get; set; } = "electronica";
 }

 public class BuzonBitacora
 {
  public DateTime Fecha { get; set; }
  public string Usuario { get; set; }
  /// <summary>
  /// Accion defaults to an empty string, while Usuario and Detalle stay null unless they are set.
  /// </summary>
  public string Accion { get; set; } = "";
  public string Detalle { get; set; }
  public long Id { get; set; }
  public int IdEntrante { get; set; }
  public string? Estado { get; set; }
 }

 /* Una factura amarrada a la OC. */
 public class BuzonFacturaSeguimiento
 {
  public int IdEntrante { get; set; }
  public long DocumentID { get; set; }
  public string Folio { get; set; }
  public DateTime? Fecha { get; set; }
  public decimal Total { get; set; }
  public decimal Saldo { get; set; }
  public bool Eliminada { get; set; }
  public bool Cancelada { get; set; }
  public bool CancelacionEnProceso { get; set; }
  public bool Timbrada { get; set; }
  public string Uuid { get; set; }
  public DateTime? FechaTimbrado { get; set; }
  public DateTime? EnviadaEn { get; set; }
  public string EnviadaA { get; set; }
  public int EnviosConOc { get; set; }
  /* borrador | emitida | enviada | cobrada | cancelada */
  public string Etapa { get; set; } = "";
  /// <summary>
  /// An invoice is live only when it is neither deleted nor cancelled. A cancellation still in
  /// progress does not change this flag.
  /// </summary>
  public bool Viva => !Eliminada && !Cancelada;
  public decimal Cobrado { get; set; }
  public long Documento { get; set; }
  public string? Factura { get; set; }
  public DateTime? FacturaFecha { get; set; }
  public string? SatStatus { get; set; }
  public string? Razon { get; set; }
  public int Tickets { get; set; }
  public DateTime? FechaSalida { get; set; }
  public bool Entregada { get; set; }
  public DateTime? FechaEntrega { get; set; }
  public string? Cfdis { get; set; }
  public DateTime? FechaPago { get; set; }
  public decimal ImportePago { get; set; }
  public string? FormaPago { get; set; }
  public string? FolioPago { get; set; }
  public long? DocumentoPago { get; set; }
  public DateTime? ReporteFecha { get; set; }
  public long? DocumentoReporte { get; set; }
 }
