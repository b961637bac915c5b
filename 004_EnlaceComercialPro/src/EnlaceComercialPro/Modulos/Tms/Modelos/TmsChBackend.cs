/*
 * Plain data classes hold a transport module's trip expenses, a driver's start-of-trip response,
 * expense-to-invoice matching results, and vehicle and driver records. Only MovilChGasto.Estado
 * and two defaults compute anything. TmsChoferInicio bundles MovilChGasto lists with the driver's
 * trips, units and events. TmsConciliacionDetalle pairs an expense's id, concept and amount with
 * invoice fields, and TmsConciliacionResultado wraps a list of them with counters. No state is
 * shared and no call order is needed.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Tms.Modelos
{
    public sealed class MovilChGasto
    {
        public int      Id            { get; set; }
        public int      ViajeId       { get; set; }
        /// <summary>
        /// Fecha may be null, while CreatedAt is a non-nullable DateTime and so always has a value.
        /// </summary>
        public DateTime? Fecha        { get; set; }
        public DateTime CreatedAt     { get; set; }
        public string?  Concepto      { get; set; }
        public string?  Descripcion   { get; set; }
        public decimal  Importe       { get; set; }
        public bool     Conciliado    { get; set; }
        public bool     Aprobado      { get; set; }
        public int?     LiquidacionId { get; set; }
        public string?  UnidadPlaca   { get; set; }
        public string?  Ruta          { get; set; }
        public bool     TieneFoto     { get; set; }
        /// <summary>
        /// The checks run in a fixed order, so a settlement wins over Conciliado, and Conciliado
        /// wins over Aprobado. LiquidacionId is nullable, so a null id makes the comparison false
        /// and falls through just as 0 does. For example, null with Conciliado and Aprobado both
        /// true gives "Conciliado", while an id of 7 gives 7 wrapped between two nsj.dltz texts.
        /// </summary>
        public string   Estado => LiquidacionId > 0 ? $"{nsj.dltz(14003)}{LiquidacionId}{nsj.dltz(8764)}"
                              : Conciliado          ? "Conciliado"
                              : Aprobado            ? "Aprobado"
                              :                        "Pendiente";
    }

    /// <summary>Respuesta del endpoint de inicio: viaje + destino + operador + unidad.</summary>
    public sealed class TmsChoferInicio
    {
        /// <summary>
        /// The collections and Operador start as new instances, so a fresh object never holds null
        /// lists. Actual and Destino start null, and DestinoDireccion starts as an empty string.
        /// </summary>
        public MovilChOperador Operador { get; set; } = new();
        public List<MovilChViaje> Viajes { get; set; } = new();
        public List<MovilChUnidad> Unidades { get; set; } = new();
        public MovilChViaje? Actual { get; set; } = null!;
        public MovilChDestino? Destino { get; set; } = null!;
        public string DestinoDireccion { get; set; } = "";
        public List<MovilChEvento> Eventos { get; set; } = new();
        public List<MovilChGasto> Gastos { get; set; } = new();
        /// <summary>Documento de la carta porte si ya se generó.</summary>
        public CartaPorteDocInfo? CartaPorte { get; set; }
        /// <summary>Avisos del viaje.</summary>
        public List<string> Avisos { get; set; } = new();
    }

    public sealed class TmsConciliacionDetalle
    {
        public int      GastoId { get; set; }
        public string?  Concepto { get; set; }
        public decimal  Importe { get; set; }
        /// <summary>
        /// Match and Propuesta are separate flags, and nothing here stops both from being set.
        /// </summary>
        public bool     Match { get; set; }
        public string?  Uuid { get; set; }
        public string?  RfcEmisor { get; set; }
        public string?  Emisor { get; set; }
        public string?  Folio { get; set; }
        /// <summary>
        /// The invoice-side fields are nullable and can stay null on a row, while GastoId and
        /// Importe always carry values.
        /// </summary>
        public decimal? TotalCfdi { get; set; }
        /// <summary>
        /// Fecha is text here, whereas TmsCfdiCandidato.Fecha is a DateTime.
        /// </summary>
        public string?  Fecha { get; set; }
        public bool     Propuesta { get; set; }
    }

    public sealed class TmsConciliacionResultado
    {
        /// <summary>
        /// Ok starts true and stays true unless something sets it to false. The four counters start
        /// at zero and are not derived from Detalles.
        /// </summary>
        public bool Ok { get; set; } = true;
        public string? Aviso { get; set; }
        public int Total { get; set; }
        public int Conciliados { get; set; }
        public int SinMatch { get; set; }
        public int Propuestas { get; set; }
        public List<TmsConciliacionDetalle> Detalles { get; set; } = new();
    }

    public sealed class TmsCfdiCandidato
    {
        public string? Uuid { get; set; }
        public string? RfcEmisor { get; set; }
        public string? NombreEmisor { get; set; }
        public string? Serie { get; set; }
        public string? Folio { get; set; }
        public DateTime Fecha { get; set; }
        public decimal Total { get; set; }
        /// <summary>
        /// Total is required, but Subtotal may be null.
        /// </summary>
        public decimal? Subtotal { get; set; }
    }

    public sealed class TmsGastoPorConciliar
    {
        public int        Id { get; set; }
        public string?    Concepto { get; set; }
        public decimal    Importe { get; set; }
        public DateTime?  Fecha { get; set; }
        public DateTime?  CreatedAt { get; set; }
        public string?    RfcEmisor { get; set; }
        /// <summary>
        /// An expense can carry its own issuer RFC and invoice UUID, and both may be null.
        /// </summary>
        public string?    UuidCFDI { get; set; }
    }

    public sealed class TmsUnidad
    {
        public int Id { get; set; }
        public string? Nombre { get; set; }
        public string? PlacaVM { get; set; }
        public string? ConfigVehicular { get; set; }
        public int? AnioModeloVM { get; set; }
        /// <summary>
        /// PesoBrutoVehicular and PrimaSeguro default to 0 when not set.
        /// </summary>
        public decimal PesoBrutoVehicular { get; set; }
        public string? PermSCT { get; set; }
        public string? NumPermisoSCT { get; set; }
        public string? AseguraRespCivil { get; set; }
        public string? PolizaRespCivil { get; set; }
        public decimal PrimaSeguro { get; set; }
        /// <summary>
        /// Each expiry date is nullable, and null means no date is recorded.
        /// </summary>
        public DateTime? PermisoSCTVence { get; set; }
        public DateTime? PolizaVence { get; set; }
        public DateTime? VerificacionVence { get; set; }
        public DateTime? TarjetaCircVence { get; set; }
        /// <summary>
        /// Activo defaults to true, so a new unit counts as active unless it is cleared.
        /// </summary>
        public bool Activo { get; set; } = true;
        public bool EsAjeno { get; set; }
    }

    public sealed class TmsOperador
    {
        public int Id { get; set; }
        public string? Nombre { get; set; }
        public string? Rfc { get; set; }
        public string? NumLicencia { get; set; }
        public string? Telefono { get; set; }
        public string? DomCp { get; set; }
        public string? DomEstadoCode { get; set; }
        public string? DomMunicipioCode { get; set; }
        public string? DomColoniaCode { get; set; }
        public string? DomCalle { get; set; }
        public string? DomNumExt { get; set; }
        public string? DomNumInt { get; set; }
        /// <summary>
        /// The country default comes from an nsj.dltz call that runs each time an instance is
        /// constructed.
        /// </summary>
        public string DomPais { get; set; } = nsj.dltz(13524);
        public DateTime? LicenciaVence { get; set; }
        public DateTime? AptoMedicoVence { get; set; }
        /// <summary>
        /// Operators also default to active.
        /// </summary>
        public bool Activo { get; set; } = true;
    }
}
