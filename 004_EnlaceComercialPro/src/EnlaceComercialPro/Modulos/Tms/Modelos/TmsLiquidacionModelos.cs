/*
 * Plain data classes for the TMS operator settlement (liquidación) and the lookups around it: the
 * settlement header and its trip rows, trips still pending settlement, reimbursable expenses, the
 * creation request, customer addresses, Carta Porte locations and documents that are expiring.
 * They hold no logic of their own. The exception is TmsDomicilioCliente, whose read-only aliases
 * mirror the address member names of TmsUbicacionCcp.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

/// <summary>Cabecera de una liquidación a operador (dbo.ECP_TMS_LiquidacionOperador).</summary>
public sealed class TmsLiquidacion
{
    public int Id { get; set; }
    public int OperadorId { get; set; }
    public string? Operador { get; set; }
    public string? Folio { get; set; }
    public DateTime? PeriodoInicio { get; set; }
    public DateTime? PeriodoFin { get; set; }
    public string? Notas { get; set; }
    public string? Estado { get; set; }
    /// <summary>
    /// Total, NetoAPagar and TotalPagar are each stored as given; nothing in this class derives one
    /// from the others or keeps them consistent.
    /// </summary>
    public decimal Total { get; set; }
    public decimal MontoViajes { get; set; }
    public decimal GastosComprobados { get; set; }
    public decimal Anticipos { get; set; }
    public decimal Bonos { get; set; }
    public decimal Descuentos { get; set; }
    public DateTime? PagadaAt { get; set; }
    public decimal NetoAPagar { get; set; }
    public decimal TotalPagar { get; set; }
    public bool Confirmada { get; set; }
    public DateTime? FechaPago { get; set; }
    public string? PagadoPor { get; set; }
    /// <summary>
    /// Nullable, so an unset value stays null rather than reading as id 0.
    /// </summary>
    public int? SaldoAplicadoEnId { get; set; }
    public string? CreatedBy { get; set; }
    public DateTime? CreatedAt { get; set; }
    public DateTime? DeletedAt { get; set; }
}

/// <summary>Renglón de una liquidación: un viaje incluido.</summary>
public sealed class TmsLiquidacionDetalle
{
    public int Id { get; set; }
    public int LiquidacionId { get; set; }
    public int ViajeId { get; set; }
    public string? Folio { get; set; }
    public DateTime? Fecha { get; set; }
    public string? Ruta { get; set; }
    public decimal PagoOperador { get; set; }
    public decimal GastosComprobados { get; set; }
    public string? BasePago { get; set; }
}

/// <summary>Viaje del operador aún sin liquidar, con su pago calculado.</summary>
public sealed class TmsLiqViajePendiente
{
    public int ViajeId { get; set; }
    public string? Folio { get; set; }
    public DateTime? Fecha { get; set; }
    public string? Ruta { get; set; }
    public string? Cliente { get; set; }
    public string? Estado { get; set; }
    public decimal ProyOperador { get; set; }
    /// <summary>
    /// These two are nullable, unlike the other amounts, so a missing collected amount or
    /// percentage stays null instead of reading as 0.
    /// </summary>
    public decimal? MontoCobrado { get; set; }
    public decimal? PagoOperadorPct { get; set; }
    public decimal GastosComprobados { get; set; }
    public decimal GastosPorAprobar { get; set; }
    public decimal Pago { get; set; }
    public string? BasePago { get; set; }
}

/// <summary>Gasto reembolsable al operador.</summary>
public sealed class TmsLiqGasto
{
    public int Id { get; set; }
    public int ViajeId { get; set; }
    public DateTime? Fecha { get; set; }
    public string? Concepto { get; set; }
    public string? Descripcion { get; set; }
    public decimal Importe { get; set; }
    /// <summary>
    /// A bool? keeps three states, true, false and null for not set. Suelto below is a plain bool
    /// and defaults to false.
    /// </summary>
    public bool? Conciliado { get; set; }
    public bool? Aprobado { get; set; }
    public string? UnidadPlaca { get; set; }
    public string? Ruta { get; set; }
    public bool Suelto { get; set; }
}

/// <summary>Domicilio de un cliente (dbo.admDomicilios).</summary>
public sealed class TmsDomicilioCliente
{
    public string? Calle { get; set; }
    public string? NumExterior { get; set; }
    public string? NumInterior { get; set; }
    public string? Colonia { get; set; }
    public string? Ciudad { get; set; }
    public string? Estado { get; set; }
    public string? CodPostal { get; set; }
    public string? Pais { get; set; }
    public string? Referencia { get; set; }
    public string? Rfc { get; set; }
    /// <summary>
    /// These read-only aliases use the same names as TmsUbicacionCcp's Cp, NumExt, NumInt and the
    /// three Code members, and each has no setter.
    /// </summary>
    public string? Cp => CodPostal;
    public string? NumExt => NumExterior;
    public string? NumInt => NumInterior;
    /// <summary>
    /// The Code aliases return the names stored in Estado, Ciudad and Colonia, not separate codes.
    /// For example, Ciudad = "X" gives MunicipioCode = "X", and changing Ciudad changes
    /// MunicipioCode.
    /// </summary>
    public string? EstadoCode => Estado;
    public string? MunicipioCode => Ciudad;
    public string? ColoniaCode => Colonia;
}

/// <summary>Ubicación del catálogo de Carta Porte.</summary>
public sealed class TmsUbicacionCcp
{
    public long UbicacionID { get; set; }
    /// <summary>
    /// KeyCcp is nullable, but AddressDetailID below is a plain long and reads 0 when unset.
    /// </summary>
    public long? KeyCcp { get; set; }
    public string? Nombre { get; set; }
    public string? Ciudad { get; set; }
    public string? Estado { get; set; }
    public string? Rfc { get; set; }
    public string? RazonSocial { get; set; }
    public string? Cp { get; set; }
    public string? EstadoCode { get; set; }
    public string? MunicipioCode { get; set; }
    public string? ColoniaCode { get; set; }
    public string? Calle { get; set; }
    public string? NumExt { get; set; }
    public string? NumInt { get; set; }
    public string? Pais { get; set; }
    public long AddressDetailID { get; set; }
}

/// <summary>Petición para crear una liquidación a operador.</summary>
public sealed class TmsLiquidacionCrear
{
    public int OperadorId { get; set; }
    /// <summary>
    /// No list is created by default, so ViajeIds and Items can be null as well as empty, and
    /// readers must handle both.
    /// </summary>
    public List<int>? ViajeIds { get; set; }
    public DateTime? PeriodoInicio { get; set; }
    public DateTime? PeriodoFin { get; set; }
    /// <summary>
    /// A decimal left unset reads as 0.
    /// </summary>
    public decimal Anticipos { get; set; }
    public decimal Bonos { get; set; }
    public decimal Descuentos { get; set; }
    public string? Notas { get; set; }
    public bool SoloPendientes { get; set; }
    public List<int>? Items { get; set; }
}

/// <summary>Documento de una unidad u operador que vence (o ya venció).</summary>
public sealed class TmsDocVence
{
    /// <summary>
    /// Each string starts as "" rather than null.
    /// </summary>
    public string Entidad { get; set; } = "";
    public int EntidadId { get; set; }
    public string EntidadNombre { get; set; } = "";
    public string Documento { get; set; } = "";
    public string Numero { get; set; } = "";
    /// <summary>
    /// A non-nullable DateTime, so an unset value is DateTime.MinValue.
    /// </summary>
    public DateTime Vence { get; set; }
    /// <summary>
    /// Stored separately from Vence; nothing in this class recomputes it when Vence changes.
    /// </summary>
    public int DiasRestantes { get; set; }
    public string Estado { get; set; } = "";
}
