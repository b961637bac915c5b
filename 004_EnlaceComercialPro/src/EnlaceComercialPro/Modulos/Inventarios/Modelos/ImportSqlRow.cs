/*
 * Models a spreadsheet product import in three stages: a bare row of parsed fields, the same row
 * extended with its validation outcome, and the request that sends rows back to be executed.
 * ImportRowResult inherits every ImportRow field, so a validated row carries its data plus status,
 * message and any matched or target product ids. DefaultsImport holds default values for the
 * fiscal key and tax code, and AlmacenInfo is an immutable record of warehouse id, name and depot
 * id. Apart from property defaults, none of these types contains logic.
 */
using System;
using System.Collections.Generic;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos
{
    // ═══ Fila pura del Excel (sin estado) ═══
    public class ImportRow
    {
        public const int MaxRows = ImportExcelLector.MaxFilas;
        /// <summary>
        /// Key and name start as empty strings, not null, so a row that never set them still reads
        /// as "" rather than null.
        /// </summary>
        public string ProductKey { get; set; } = "";
        public string ProductName { get; set; } = "";
        public string? ProductDescription { get; set; }
        public string? Category1 { get; set; }
        public string? BarCode { get; set; }
        public string? Unit { get; set; }
        /// <summary>
        /// Starts at 1 when the row sets no type.
        /// </summary>
        public long ProductTypeID { get; set; } = 1;
        public decimal PriceList { get; set; }
        public decimal CostPrice { get; set; }
        public decimal PricePromo { get; set; }
        public string? ClaveProdServ { get; set; }       // del Excel (SAT)
        public string? ClaveUnidad { get; set; }
        public bool AvailableForSale { get; set; } = true;
        public bool CanSaleNegative { get; set; } = false;
        public string? IVA { get; set; }                 // tasa en %, ej. "16"
        public string? Category2 { get; set; }
        public string? Category3 { get; set; }
        public string? Category4 { get; set; }
        public string? UnitSale { get; set; }
        public string? UnitBuy { get; set; }
        public string? UnitFiscal { get; set; }
        public decimal QtyMinimum { get; set; }
        public decimal ProductVolume { get; set; }
        public string? Waranty { get; set; }
        public bool NewProduct { get; set; } = false;
        public bool ProductIsDemo { get; set; } = false;
        public bool UseLot { get; set; } = false;
        public bool UseSerialNumber { get; set; } = false;
        /// <summary>
        /// These dates are nullable, so an absent discontinuation or promotion window stays null
        /// instead of taking a default date.
        /// </summary>
        public DateTime? DiscontinuedOn { get; set; }
        public DateTime? PricePromoValidFrom { get; set; }
        public DateTime? PricePromoValidUntil { get; set; }
        public string? Divisa { get; set; }

        // ⭐ Se llena al leer el headerRow (blancos del Excel)
        public List<string>? CamposConValor { get; set; }

        // ⭐ Solo las filas con monedas no permitidas → "No se pudo leer esta fila (moneda X no manejada)".
        //    null en filas normales. Las demás errores (falta ProductKey/ProductName) siguen viniendo
        //    de su propia validación.
        public string? ErrorLectura { get; set; }
    }

    // ═══ Fila con resultado ═══
    public class ImportRowResult : ImportRow
    {
        public int Fila { get; set; }                 // 2, 3, 4... (1 = headers)
        public string Estado { get; set; } = "";      // "valido" | "conError" | "yaExiste" | "duplicado"
        public string? Mensaje { get; set; }          // "Falta Nombre", "Ya existe (SKU 00001)", etc.
        public bool ClaveSugerida { get; set; }
        public long? ExisteProductoId { get; set; }   // si Estado = "yaExiste" → ProductId del existente
        public int Similares { get; set; }            // conteo de coincidencias por nombre (aprox.)
        public bool ClaveSatPropuesta { get; set; }   // terminó con la clave genérica de producto (01010101) por falta de ProdServSAT
        /// <summary>
        /// Nullable like ExisteProductoId; a row can carry a target id for updating separately from
        /// the id of a matched existing product.
        /// </summary>
        public long? ActualizarProductoId { get; set; }
        public List<CambioImport>? Cambios { get; set; }
    }

    // ═══ Request para ejecutar ═══
    public class ImportEjecutarReq
    {
        /// <summary>
        /// Starts as an empty list, never null by default, and is typed as ImportRow, so the
        /// request carries only row data and not result fields such as Estado or Mensaje.
        /// </summary>
        public List<ImportRow> Rows { get; set; } = new();
        /// <summary>
        /// By default duplicates are skipped and existing products are not updated; the two flags
        /// are independent and can be combined.
        /// </summary>
        public bool SaltarDuplicados { get; set; } = true;
        public bool Actualizar { get; set; } = false;
    }

    // ═══ DefaultsImport ═══
    public sealed class DefaultsImport
    {
        public string ClaveProdServ { get; set; } = "";   // clave SAT del servicio genérico
        public string Impuesto { get; set; } = "";        // TC2.TaxCode
    }

    // ═══ AlmacenInfo (compartido para validación y mapeo) ═══
    public record AlmacenInfo(long Id, string Nombre, long DepotID);
}
