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
        // Redes de seguridad server-side: si llegan, el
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
}
