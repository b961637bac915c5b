/*
 * Declares plain data classes nested in the partial controller, grouped by product area: base and
 * extra taxes, inventory flags, kit components, logistics, matrix setup, prices and bulk changes.
 * They hold no logic, since every member is an auto-property, so all validation and meaning come
 * from the code that reads them. Both bulk-change requests share MasivoPreciosFiltro, so a change
 * to the filter affects the price and characteristic flows alike. Only a few members have
 * initializers; the rest start at the type default: zero for numbers, false for flags and null for
 * strings and lists.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers;

public partial class ProductosSDKController : ControllerBase
{
    // ── DTOs ─────────────────────────────────────────────────────────────────
    public class ImpuestoBaseReq
    {
        /// <summary>
        /// Every numeric field defaults to zero, so at this level an omitted value cannot be told
        /// apart from an explicit zero.
        /// </summary>
        public long TaxTypeID { get; set; }
        public decimal TaxPerc { get; set; }
        public decimal CustomTaxPerc { get; set; }
        public decimal CustomFee { get; set; }
        public long RetentionTypeID { get; set; }
        public decimal RetentionPerc { get; set; }
        /// <summary>
        /// No initializer, so an omitted value stays null, unlike ImpuestoExtraItem.Codigo, which
        /// starts as an empty string.
        /// </summary>
        public string ObjetoImpuesto { get; set; }
        public decimal Cuota { get; set; }
        public bool CuotaIVAsIEPS { get; set; }
    }
    /// <summary>
    /// Codigo starts as an empty string, so it is null only if null is assigned explicitly.
    /// </summary>
    public class ImpuestoExtraItem { public string Codigo { get; set; } = ""; public decimal Perc { get; set; } }
    public class ImpuestosAdicionalesReq
    {
        /// <summary>
        /// Neither list is initialized, so readers must handle null as well as empty lists.
        /// </summary>
        public List<ImpuestoExtraItem> Impuestos { get; set; }
        public List<ImpuestoExtraItem> Retenciones { get; set; }
    }
    public class FlagsInventarioReq
    {
        /// <summary>
        /// All three flags are false unless set.
        /// </summary>
        public bool UseLot { get; set; }
        public bool UseSerialNumber { get; set; }
        public bool UseProductImport { get; set; }
    }
    public class ComponenteKitItem
    {
        /// <summary>
        /// Quantity is decimal, so fractional component quantities can be represented.
        /// </summary>
        public long ComponentProductID { get; set; }
        public decimal Quantity { get; set; }
        public string Description { get; set; }
        public decimal UnitPrice { get; set; }
        public string ProductKey { get; set; }
        public string Unit { get; set; }
    }

    // Logística + embalaje + flags de pedido/habilitación/material peligroso.
    public class LogisticaReq
    {
        /// <summary>
        /// ProductVolume is a separate field, and nothing here computes it from width, height and
        /// length.
        /// </summary>
        public decimal ProductWeight { get; set; }
        public decimal ProductWidth { get; set; }
        public decimal ProductHeight { get; set; }
        public decimal ProductLength { get; set; }
        public decimal ProductVolume { get; set; }
        /// <summary>
        /// Packaging and the box counts are longs, unlike the decimal measurements above.
        /// </summary>
        public long Packaging { get; set; }
        public long QtyPerBox { get; set; }
        public long BoxesPerPallet { get; set; }
        public bool UseShipping { get; set; }
        /// <summary>
        /// Delivery time is a decimal number of weeks, while ReorderEveryXDays is an int number of
        /// days.
        /// </summary>
        public decimal WeeksToDeliver { get; set; }
        public int ReorderEveryXDays { get; set; }
        public decimal QtyMinimum { get; set; }
        public decimal QtyMax { get; set; }
        public string MaterialPeligroso { get; set; }
        public string CveMaterialPeligroso { get; set; }
        public string Embalaje { get; set; }
        public string DescripEmbalaje { get; set; }
    }

    // Cambio masivo: Campo tipo "Caract" reemplaza el flag activo de la
    // categoría CaracteristicasProductos elegida (sustituye en vez de sumar).
    public class CaractCambio { public string Campo { get; set; } = ""; public string ValorTexto { get; set; } }
    // Cambio masivo de catálogo. Hermano de MasivoPreciosReq con el mismo
    // contrato (preview JSON → ticket → confirmar), pero opera caracterísTICAS
    // de productos (Cat_Products_Map/Caract_Products_Map vía CAT_SP001_Set_CaracToGroup,
    // el mismo SP del modal de productos en masivo) en vez de precios.
    public class MasivoCaractReq
    {
        /// <summary>
        /// Both members start non-null, so a request without them gets an empty filter with
        /// SoloDisponibles true and an empty change list, not null.
        /// </summary>
        public MasivoPreciosFiltro Filtro { get; set; } = new();
        public List<CaractCambio> Cambios { get; set; } = [];
        /// <summary>
        /// Uses the same default of 50 as MasivoPreciosReq.LimitePreview.
        /// </summary>
        public int LimitePreview { get; set; } = 50;
        public bool ConfirmarTodos { get; set; }
        /// <summary>
        /// Stays null when omitted.
        /// </summary>
        public string TokenPreview { get; set; }
    }

    public class MasivoPreciosFiltro
    {
        public string Categoria { get; set; }                         // blank = todas | 0 = sin categoría
        public string Tipo { get; set; }                              // blank = todos | P|KIT|MSIMPLE|CSIMPLE
        /// <summary>
        /// IDs is the only member declared nullable, and it stays null when omitted.
        /// </summary>
        public List<long>? IDs { get; set; }                          // chips / lista explícita — anula los filtros
        public bool SoloDisponibles { get; set; } = true;             // Disponible=1 (sin baja lógica)
    }

    public class MasivoPreciosReq
    {
        /// <summary>
        /// The new filter starts with SoloDisponibles true, and Categoria and Tipo null.
        /// </summary>
        public MasivoPreciosFiltro Filtro { get; set; } = new();
        public string Campo { get; set; } = "L_PriceList";           // L_PriceList | L_PriceProm | T_Cst1 | T_Cst2 | T_Cst3
        public string Operacion { get; set; } = "REEMPLAZAR";         // SUMAR_FIJO | RESTAR_FIJO | AUMENTO_PORCENTAJE | REDUCCION_PORCENTAJE | MARGEN_PORCENTAJE | REEMPLAZAR
        /// <summary>
        /// Valor is read together with Operacion and defaults to zero when omitted.
        /// </summary>
        public decimal Valor { get; set; }
        public int LimitePreview { get; set; } = 50;                  // pedida en blanco = 50 filas como máx (3.14 §6)
        // Confirmación inmediata sin revisar la previsualización (cambio masivo
        // de riesgo: solo con selección explícita en el modal).
        public bool ConfirmarTodos { get; set; }
        // Redes de seguridad server-side (auditoría 2026-07): si llegan, el
        // backend RE-evalúa el filtro y compara filas/firma con el token del
        // preview y rechaza en seco si difieren (stale). Vacíos = sin cheque.
        public string TokenPreview { get; set; }
    }

    /// <summary>
    /// Sealed holder of a Canon string and a Total count, which default to an empty string and
    /// zero.
    /// </summary>
    public sealed class MasivoPreviewTicket
    {
        public string Canon { get; set; } = "";
        public int Total { get; set; }
    }

    public class MatrixConfigReq
    {
        /// <summary>
        /// Both criteria IDs default to zero, whether or not ProductIsMatrix is set.
        /// </summary>
        public bool ProductIsMatrix { get; set; }
        public long MatrixCriteria1 { get; set; }
        public long MatrixCriteria2 { get; set; }
    }

    // Precio general (Product_Prices, columnas PriceList/PricePromo): fila
    // especial ListNumber=0, con vigencia y usuario (3.8). El SP deja impreso
    // el ID (5.20 importación): el backend lo devuelve para que el legacy
    // escriba el subtotal.
    public class PrecioGeneralReq
    {
        public decimal PriceList { get; set; }
        public decimal PricePromo { get; set; }
        /// <summary>
        /// Dates are kept as strings, so this class does no date parsing or range checking.
        /// </summary>
        public string ValidFrom { get; set; }
        public string ValidUntil { get; set; }
    }

    // Escala por volumen (drag&drop de la tabla "Precios por volumen" del legacy).
    public class EscalaVolumenItem
    {
        public long VolumeUntil { get; set; }         // id de la fila volumen existente
        public decimal Price { get; set; }
        /// <summary>
        /// CostPerc and SalePricePercent are independent inputs, and nothing here derives one from
        /// Price.
        /// </summary>
        public decimal CostPerc { get; set; }
        public decimal SalePricePercent { get; set; }
    }

    // Precio por tipo de cliente: usa el flujo nativo Enlace Soft 3.8 para
    // agrupadores de cliente. No inventa un campo paralelo.
    public class PrecioTipoClienteReq
    {
        public long CustomerTypeID { get; set; }
        /// <summary>
        /// The class stores the sale price and both percentages side by side without deriving any
        /// of them from another.
        /// </summary>
        public decimal SalePrice { get; set; }
        public decimal SalePriceCostPercent { get; set; }
        public decimal SalePricePercent { get; set; }
    }
}
