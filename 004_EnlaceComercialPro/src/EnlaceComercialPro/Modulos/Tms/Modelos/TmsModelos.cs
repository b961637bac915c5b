/*
 * Plain data holders shaped for System.Text.Json. TmsViaje keeps one trip's route, projected cost
 * breakdown, driver, consignment-note references, billing and weekly-settlement link. TmsGastoReal
 * keeps an actual expense, tied to its trip through ViajeId, and derives its pre-tax amount.
 * TmsConfig holds global rates and the origin address. The only logic is Neto and its helpers in
 * TmsGastoReal. UsarTarifa is left out of JSON output while false, and TasaIvaAplicada is skipped
 * in both directions, so a deserialized expense always starts with 0.16 again.
 */
using System.Text.Json.Serialization;

namespace EnlaceComercialPro.Modulos.Tms.Modelos
{
    /// <summary>
    /// Viaje TMS — un flete/cotización de transporte.
    /// </summary>
    public sealed partial class TmsViaje
    {
        public int Id { get; set; }
        public string? Folio { get; set; }
        public DateTime? Fecha { get; set; }
        public string? Cliente { get; set; }
        
        /// <summary>ID Business Central del cliente (parte_id)</summary>
        public long? ClienteBEID { get; set; }
        public string? Referencia { get; set; }
        /// <summary>Id de la cotización.</summary>
        public string? CotizacionId { get; set; }
        public string? Origen { get; set; }
        public string? Destino { get; set; }
        public int? VehiculoCodigo { get; set; }
        public string? VehiculoNombre { get; set; }
        /// <summary>
        /// DistanciaKm is a non-nullable decimal, so a missing value reads as 0 rather than null.
        /// </summary>
        public decimal DistanciaKm { get; set; }
        public bool IdaYVuelta { get; set; }
        public string? Tiempo { get; set; }

        public decimal ProyPeajes { get; set; }
        public decimal ProyCombustible { get; set; }
        public decimal ProyOperador { get; set; }
        public decimal ProyViaticos { get; set; }
        public decimal ProyCostoFijo { get; set; }
        public decimal ProyOtros { get; set; }
        /// <summary>
        /// These projected amounts are stored as given. Nothing in this class recomputes
        /// ProySubtotal, ProyMargen or ProyTotal from the individual cost lines, so whoever fills
        /// them must keep them consistent.
        /// </summary>
        public decimal ProySubtotal { get; set; }
        public decimal MargenPct { get; set; }
        public decimal ProyMargen { get; set; }
        public decimal ProyTotal { get; set; }

        public string? ChoferNombre { get; set; }
        public string? ChoferTelefono { get; set; }
        public int? UnidadId { get; set; }
        public int? OperadorId { get; set; }

        // CFDI 4.0 Carta Porte
        public string? UuidCartaPorte { get; set; }
        public string? FolioCartaPorte { get; set; }
        public long? DocumentIdCartaPorte { get; set; }

        /// <summary>
        /// Id de la ubicación de DESTINO para la Carta Porte; null = sin ubicación asignada.
        /// </summary>
        public long? UbicacionDestinoId { get; set; }

        /// <summary>% que se le paga al operador si no tiene sueldo fijo (sobrescribe el global).</summary>
        public decimal? PagoOperadorPct { get; set; }

        // ============ Facturación a cliente ============
        /// <summary>Monto cobrado al cliente.</summary>
        public decimal? MontoCobrado { get; set; }

        // ============ Cobranza ============
        /// <summary>Estatus de pago del viaje.</summary>
        public string Estado { get; set; } = "PagadoNoRegistrado";
        public string? Notas { get; set; }
        public DateTime? CreatedAt { get; set; }

        // ============ Liquidación semanal ============
        public int? LiquidacionId { get; set; }

        /// <summary>"Manual" | "Cierre" — qué precio de diésel se usó en la estimación.</summary>
        public string? PrecioFuente { get; set; }

        /// <summary>
        /// Qué fuente se usó en ESTA estimación para calcular combustible.
        /// true=Tarifa (matriz origen/destino), false=Mapa (distancia×rendimiento).
        /// </summary>
        [JsonIgnore(Condition = JsonIgnoreCondition.WhenWritingDefault)]
        public bool UsarTarifa { get; set; }
    }

    /// <summary>
    /// Gasto real recuperado por viaje — peajes, diesel, casetas.
    ///
    /// Relacionales opcionales — un gasto puede (o no) atarse a:
    ///   - OperadorId/UnidadId: a qué persona/unidad pertenece.
    ///   - LiquidacionId: si está liquidado y en qué liquidación.
    /// </summary>
    public sealed class TmsGastoReal
    {
        /// <summary>
        /// Concept codes that mark an expense as carrying no IVA. LlevaIva compares against them
        /// after trimming and upper-casing the concept.
        /// </summary>
        private const string ConceptoSinIva1 = "SIN_IVA_1";
        private const string ConceptoSinIva2 = "SIN_IVA_2";

        public int Id { get; set; }
        public int ViajeId { get; set; }
        public string? Concepto { get; set; }
        public string? Descripcion { get; set; }
        public decimal Importe { get; set; }
        public DateTime? Fecha { get; set; }
        public string Origen { get; set; } = "Manual";
        public string? ChoferTelefono { get; set; }
        public string? AdjuntoUrl { get; set; }
        public string? UuidCFDI { get; set; }
        public string? RfcEmisor { get; set; }
        public string? FolioFiscal { get; set; }
        public bool Conciliado { get; set; }
        public bool Aprobado { get; set; }
        public string? AprobadoPor { get; set; }
        public int? OperadorId { get; set; }
        public int? UnidadId { get; set; }
        public int? LiquidacionId { get; set; }
        public string? UnidadPlaca { get; set; }
        public string? Notas { get; set; }
        public DateTime? CreatedAt { get; set; }
        /// <summary>
        /// TieneAdjunto is a separate stored flag, and nothing here derives it from AdjuntoUrl.
        /// </summary>
        public bool TieneAdjunto { get; set; }
        /// <summary>
        /// When Subtotal has a value, Neto returns it untouched, ignoring Importe and the IVA rate.
        /// Iva is not read by any member shown.
        /// </summary>
        public decimal? Subtotal { get; set; }
        public decimal? Iva { get; set; }

        /// <summary>Tasa de IVA con la que se desglosa el importe cuando no hay subtotal.</summary>
        [JsonIgnore]
        public decimal TasaIvaAplicada { get; set; } = 0.16m;

        /// <summary>Importe sin IVA: el subtotal si existe; si no, se desglosa del importe.</summary>
        public decimal Neto
        {
            get
            {
                // A stored subtotal wins over any estimate, even when it is 0.
                if (Subtotal.HasValue)
                    return Subtotal.Value;
                // For expenses without IVA, the full Importe is already net.
                if (!LlevaIva)
                    return Importe;
                // Splits IVA out of a gross amount and rounds to cents, with halves rounded away
                // from zero. For example, 116 / 1.16 gives 100.00, and 100 / 1.16 = 86.2069… gives
                // 86.21. A negative Importe gives a negative net.
                return Math.Round(Importe / (1m + TasaIvaAplicada), 2, MidpointRounding.AwayFromZero);
            }
        }

        /// <summary>true cuando el neto se calculó desglosando el IVA del importe.</summary>
        public bool NetoEstimado => !Subtotal.HasValue && LlevaIva;

        /// <summary>
        /// True unless the concept matches one of the two no-IVA codes. A null or blank concept
        /// therefore counts as carrying IVA.
        /// </summary>
        private bool LlevaIva
        {
            get
            {
                // Normalising first makes " sin_iva_1 " match ConceptoSinIva1. A null concept
                // becomes the empty string, so there is no null check later.
                var concepto = (Concepto ?? string.Empty).Trim().ToUpperInvariant();
                if (concepto == ConceptoSinIva1)
                    return false;
                // Any concept other than ConceptoSinIva2, including unknown codes, is treated as
                // taxed.
                return concepto != ConceptoSinIva2;
            }
        }
    }

    /// <summary>
    /// Config global del TMS — precios de combustible, rendimiento de flota,
    /// pago al operador.
    /// </summary>
    public sealed partial class TmsConfig
    {
        // Precios vigentes del combustible (MXN/L)
        public decimal PrecioDiesel { get; set; } = 20.46m;
        public decimal PrecioMagna { get; set; } = 24.29m;

        // Rendimiento promedio de la flota (km/L)
        public decimal RendPesado { get; set; } = 2.30m;   // tractocamión
        public decimal RendCamion { get; set; } = 3.00m;   // camión ligero
        public decimal RendLigero { get; set; } = 4.80m;   // pickup/vans

        public decimal SueldoOperadorDia { get; set; } = 480m;
        public decimal KmPorDiaOperador { get; set; } = 350m;
        public decimal ViaticosPorDia { get; set; } = 300m;
        public decimal CostoFijoPorKm { get; set; } = 3.00m;     // desgaste unidad
        /// <summary>
        /// Rates in this class are fractions, as the 16% comment on TasaIvaCostos shows, so 0.15
        /// means 15%.
        /// </summary>
        public decimal MargenPct { get; set; } = 0.15m;

        // Pago al operador por % del total: si está ON, el operador cobra PctOperador del proyecto.
        public bool OperadorPorcentaje { get; set; } = false;
        public decimal PctOperador { get; set; } = 0.15m;
        /// <summary>
        /// TmsGastoReal never reads this value. Its own TasaIvaAplicada defaults separately to
        /// 0.16, so changing this setting does not change how Neto is split.
        /// </summary>
        public decimal TasaIvaCostos { get; set; } = 0.16m; // IVA de los costos (default 16%)

        // Dirección/datos de origen para la Carta Porte.
        public string? OrigenNombre { get; set; }
        /// <summary>
        /// The origin fields are nullable and not validated here, so a consignment note built from
        /// them has to handle missing values itself.
        /// </summary>
        public string? OrigenRfc { get; set; }
        public string? OrigenCp { get; set; }
        public string? OrigenEstadoCode { get; set; }
        public string? OrigenMunicipioCode { get; set; }
        public string? OrigenColoniaCode { get; set; }
        public string? OrigenCalle { get; set; }
        public string? OrigenNumExt { get; set; }
        public string? OrigenNumInt { get; set; }
    }
}
