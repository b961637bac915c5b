/*
 * Turns one spreadsheet row, already keyed by the template header constants, into an ImportRow by
 * reading each cell with a typed helper. FilaDe is the entry point: it calls GetStr, GetBool,
 * GetDec, GetFecha, GetTipoProducto and ClaveProdServDeCelda once per field and passes one shared
 * error list to the decimal and date readers. Values that cannot be read become zero or null, and
 * their messages are joined into ErrorLectura, so a bad cell never stops the row. AliasColumnas
 * and NormCol support matching alternative column names to those headers, and EsBooleanoTexto
 * reports whether a text is one of the values GetBool recognises.
 */
using System.Text;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios
{
    /// <summary>
    /// Normaliza celdas típicas de Excel: booleanos en español/EN, decimales con coma,
    /// fechas en texto y claves de catálogo con ceros a la izquierda.
    /// </summary>
    public static class ImportExcelCeldas
    {
        /// <summary>Indica si el texto es un valor booleano reconocido (vacío, 1/-1/0, sí/no, true/false, yes, verdadero/falso).</summary>
        public static bool EsBooleanoTexto(string? s)
        {
            // Null becomes the empty string, so a missing cell counts as a recognised value,
            // matching GetBool, which returns its default in that case.
            var t = (s ?? "").Trim().ToLowerInvariant();
            // "-1" is accepted as true alongside "1"; both accented "sí" and plain "si" are listed
            // because the comparison is exact after lower-casing.
            return t is "" or "1" or "-1" or "true" or "yes" or "verdadero" or "si" or "sí"
                || t is "0" or "false" or "no" or "falso";
        }

        /// <summary>
        /// Maps each alternative column name to one template header, and several aliases can share
        /// a header. Lookups ignore case with ordinal comparison, so "SKU", "Sku" and "sku" all
        /// resolve to ClaveProducto.
        /// </summary>
        public static readonly Dictionary<string, string> AliasColumnas = new(StringComparer.OrdinalIgnoreCase)
        {
            // Clave de producto
            ["cve_prod"] = EncabezadosExcelPlantillaCompras.ClaveProducto,
            ["no_parte"] = EncabezadosExcelPlantillaCompras.ClaveProducto,
            ["noparte"] = EncabezadosExcelPlantillaCompras.ClaveProducto,
            ["clave"] = EncabezadosExcelPlantillaCompras.ClaveProducto,
            ["sku"] = EncabezadosExcelPlantillaCompras.ClaveProducto,
            // Nombre
            ["nombre_producto"] = EncabezadosExcelPlantillaCompras.Nombre,
            ["producto"] = EncabezadosExcelPlantillaCompras.Nombre,
            ["descripcion_larga"] = EncabezadosExcelPlantillaCompras.Nombre,
            ["name"] = EncabezadosExcelPlantillaCompras.Nombre,
            // Servicio
            ["es_servicio"] = EncabezadosExcelPlantillaCompras.EsServicio,
            // Descripción / detalle
            ["descripcion"] = EncabezadosExcelPlantillaCompras.Descripcion,
            ["detalle"] = EncabezadosExcelPlantillaCompras.Descripcion,
            ["observaciones"] = EncabezadosExcelPlantillaCompras.Descripcion,
            // Categorías
            ["categoria_1"] = EncabezadosExcelPlantillaCompras.Categoria1,
            ["cat1"] = EncabezadosExcelPlantillaCompras.Categoria1,
            ["c1"] = EncabezadosExcelPlantillaCompras.Categoria1,
            ["grupo"] = EncabezadosExcelPlantillaCompras.Categoria1,
            ["categoria_2"] = EncabezadosExcelPlantillaCompras.Categoria2,
            ["cat2"] = EncabezadosExcelPlantillaCompras.Categoria2,
            ["categoria_3"] = EncabezadosExcelPlantillaCompras.Categoria3,
            ["cat3"] = EncabezadosExcelPlantillaCompras.Categoria3,
            ["categoria_4"] = EncabezadosExcelPlantillaCompras.Categoria4,
            ["cat4"] = EncabezadosExcelPlantillaCompras.Categoria4,
            // Códigos de barras
            ["codigo_barras"] = EncabezadosExcelPlantillaCompras.CodigoBarras,
            ["ean"] = EncabezadosExcelPlantillaCompras.CodigoBarras,
            // Unidades
            ["unidad_medida"] = EncabezadosExcelPlantillaCompras.Unidad,
            ["unidad"] = EncabezadosExcelPlantillaCompras.Unidad,
            ["id_unidad"] = EncabezadosExcelPlantillaCompras.Unidad,
            ["unidad_venta"] = EncabezadosExcelPlantillaCompras.UnidadVenta,
            ["unidad_de_venta"] = EncabezadosExcelPlantillaCompras.UnidadVenta,
            ["unidad_compra"] = EncabezadosExcelPlantillaCompras.UnidadCompra,
            ["unidad_de_compra"] = EncabezadosExcelPlantillaCompras.UnidadCompra,
            ["unidad_fiscal"] = EncabezadosExcelPlantillaCompras.UnidadFiscal,
            ["unidad_factura"] = EncabezadosExcelPlantillaCompras.UnidadFiscal,
            // Tipo
            ["tipo_producto"] = EncabezadosExcelPlantillaCompras.TipoProducto,
            ["tipo"] = EncabezadosExcelPlantillaCompras.TipoProducto,
            ["tipo_aux"] = EncabezadosExcelPlantillaCompras.TipoProducto,
            ["tipo_articulo"] = EncabezadosExcelPlantillaCompras.TipoProducto,
            // Precios
            ["precio_venta"] = EncabezadosExcelPlantillaCompras.Precio,
            ["precio"] = EncabezadosExcelPlantillaCompras.Precio,
            ["precio_lista"] = EncabezadosExcelPlantillaCompras.Precio,
            ["precio_publico"] = EncabezadosExcelPlantillaCompras.Precio,
            ["costo_promedio"] = EncabezadosExcelPlantillaCompras.CostoPromedio,
            ["costo"] = EncabezadosExcelPlantillaCompras.CostoPromedio,
            ["costo_unitario"] = EncabezadosExcelPlantillaCompras.CostoPromedio,
            ["precio_oferta"] = EncabezadosExcelPlantillaCompras.PrecioPromocional,
            ["precio_promocional"] = EncabezadosExcelPlantillaCompras.PrecioPromocional,
            // Vigencia promo
            ["vigencia_promo_ini"] = EncabezadosExcelPlantillaCompras.PrecioPromocionalVigIni,
            ["vigencia_promo_inicio"] = EncabezadosExcelPlantillaCompras.PrecioPromocionalVigIni,
            ["vigencia_promo_fin"] = EncabezadosExcelPlantillaCompras.PrecioPromocionalVigFin,
            ["vigencia_promo_final"] = EncabezadosExcelPlantillaCompras.PrecioPromocionalVigFin,
            // Fiscal SAT
            ["clave_sat"] = EncabezadosExcelPlantillaCompras.ClaveSAT,
            ["cve_prod_serv"] = EncabezadosExcelPlantillaCompras.ClaveSAT,
            ["clave_producto_sat"] = EncabezadosExcelPlantillaCompras.ClaveSAT,
            ["sat"] = EncabezadosExcelPlantillaCompras.ClaveSAT,
            ["unidad_sat"] = EncabezadosExcelPlantillaCompras.UnidadSAT,
            ["cve_unidad"] = EncabezadosExcelPlantillaCompras.UnidadSAT,
            ["clave_unidad_sat"] = EncabezadosExcelPlantillaCompras.UnidadSAT,
            // Otros flags
            ["venta_disponible"] = EncabezadosExcelPlantillaCompras.VentaDisponible,
            ["disponible_venta"] = EncabezadosExcelPlantillaCompras.VentaDisponible,
            ["disponible"] = EncabezadosExcelPlantillaCompras.VentaDisponible,
            ["permitir_negativos"] = EncabezadosExcelPlantillaCompras.StockNegativo,
            ["vender_en_negativo"] = EncabezadosExcelPlantillaCompras.StockNegativo,
            // IVA
            ["iva"] = EncabezadosExcelPlantillaCompras.IVA,
            ["iva_porciento"] = EncabezadosExcelPlantillaCompras.IVA,
            ["tasa_iva"] = EncabezadosExcelPlantillaCompras.IVA,
            // Inventario
            ["nivel_minimo"] = EncabezadosExcelPlantillaCompras.NivelMinimo,
            ["min_stock"] = EncabezadosExcelPlantillaCompras.NivelMinimo,
            ["stock_minimo"] = EncabezadosExcelPlantillaCompras.NivelMinimo,
            ["volumen_ml"] = EncabezadosExcelPlantillaCompras.VolumenMl,
            ["peso_volumetrico"] = EncabezadosExcelPlantillaCompras.VolumenMl,
            // Garantía y estado del producto
            ["garantia"] = EncabezadosExcelPlantillaCompras.Garantia,
            ["warranty"] = EncabezadosExcelPlantillaCompras.Garantia,
            ["nuevo_producto"] = EncabezadosExcelPlantillaCompras.NuevoProducto,
            ["nuevo"] = EncabezadosExcelPlantillaCompras.NuevoProducto,
            ["producto_demo"] = EncabezadosExcelPlantillaCompras.ProductoDemo,
            ["demo"] = EncabezadosExcelPlantillaCompras.ProductoDemo,
            // Lotes y series
            ["uso_lote"] = EncabezadosExcelPlantillaCompras.UsoLote,
            ["usa_lote"] = EncabezadosExcelPlantillaCompras.UsoLote,
            ["lote"] = EncabezadosExcelPlantillaCompras.UsoLote,
            ["uso_serie"] = EncabezadosExcelPlantillaCompras.UsoSerie,
            ["usa_serie"] = EncabezadosExcelPlantillaCompras.UsoSerie,
            ["numero_serie"] = EncabezadosExcelPlantillaCompras.UsoSerie,
            // Descontinuación
            ["fecha_descontinuacion"] = EncabezadosExcelPlantillaCompras.FechaDescontinuacion,
            ["descontinuado"] = EncabezadosExcelPlantillaCompras.FechaDescontinuacion,
            // Divisa
            ["divisa"] = EncabezadosExcelPlantillaCompras.Divisa,
            ["moneda"] = EncabezadosExcelPlantillaCompras.Divisa,
            ["currency"] = EncabezadosExcelPlantillaCompras.Divisa,
        };

        /// <summary>Elimina acentos y espacios de una cadena para comparación flexible de encabezados.</summary>
        public static string NormCol(string? s)
        {
            // FormD splits an accented letter into its base letter plus a combining mark, so "í"
            // becomes "i" followed by a mark that the loop below drops.
            var normalized = (s ?? "").Normalize(NormalizationForm.FormD);
            // Only letters and digits that are not combining marks are kept, lower-cased:
            // "Categoría 1" gives "categoria1" and "cve_prod" gives "cveprod", because spaces and
            // underscores are dropped.
            var sb = new StringBuilder();
            foreach (var c in normalized)
                if (char.IsLetterOrDigit(c) && char.GetUnicodeCategory(c) != System.Globalization.UnicodeCategory.NonSpacingMark)
                    sb.Append(char.ToLowerInvariant(c));
            // Null or empty input returns the empty string.
            return sb.ToString();
        }

        /// <summary>Convierte una fila leída (encabezado → valor) en <see cref="ImportRow"/>.</summary>
        public static ImportRow FilaDe(IDictionary<string, object?> d)
        {
            // The decimal and date readers append to this one list, and their messages end up in
            // ErrorLectura in the order the initializer below reads the fields.
            var errs = new List<string>();
            // A row marked as a service forces ProductTypeID to 4 further down, whatever the type
            // column holds.
            bool tieneProductoServicio = GetBool(d, EncabezadosExcelPlantillaCompras.EsServicio);
            // Lists the headers whose cells hold non-blank text, leaving out the product key and
            // the service flag; lookups in this method use the header constants as exact keys.
            var camposConValor = d.Where(kv => kv.Key != EncabezadosExcelPlantillaCompras.ClaveProducto && kv.Key != EncabezadosExcelPlantillaCompras.EsServicio
                && kv.Value != null && !string.IsNullOrWhiteSpace(kv.Value.ToString())).Select(kv => kv.Key).ToList();
            // The type is set for every service row, so TipoProducto is added here as a field with
            // a value even when its cell was blank.
            if (tieneProductoServicio && !camposConValor.Contains(EncabezadosExcelPlantillaCompras.TipoProducto)) camposConValor.Add(EncabezadosExcelPlantillaCompras.TipoProducto);
            // Members are read in the order they appear in the initializer, so a single GetDec or
            // GetFecha call that fails adds exactly one message.
            return new ImportRow
            {
                CamposConValor = camposConValor,
                Category2 = GetStr(d, EncabezadosExcelPlantillaCompras.Categoria2),
                Category3 = GetStr(d, EncabezadosExcelPlantillaCompras.Categoria3),
                Category4 = GetStr(d, EncabezadosExcelPlantillaCompras.Categoria4),
                UnitSale = GetStr(d, EncabezadosExcelPlantillaCompras.UnidadVenta),
                UnitBuy = GetStr(d, EncabezadosExcelPlantillaCompras.UnidadCompra),
                UnitFiscal = GetStr(d, EncabezadosExcelPlantillaCompras.UnidadFiscal),
                QtyMinimum = GetDec(d, EncabezadosExcelPlantillaCompras.NivelMinimo, errs),
                ProductVolume = GetDec(d, EncabezadosExcelPlantillaCompras.VolumenMl, errs),
                Waranty = GetStr(d, EncabezadosExcelPlantillaCompras.Garantia),
                NewProduct = GetBool(d, EncabezadosExcelPlantillaCompras.NuevoProducto),
                ProductIsDemo = GetBool(d, EncabezadosExcelPlantillaCompras.ProductoDemo),
                UseLot = GetBool(d, EncabezadosExcelPlantillaCompras.UsoLote),
                UseSerialNumber = GetBool(d, EncabezadosExcelPlantillaCompras.UsoSerie),
                DiscontinuedOn = GetFecha(d, EncabezadosExcelPlantillaCompras.FechaDescontinuacion, errs),
                PricePromoValidFrom = GetFecha(d, EncabezadosExcelPlantillaCompras.PrecioPromocionalVigIni, errs),
                PricePromoValidUntil = GetFecha(d, EncabezadosExcelPlantillaCompras.PrecioPromocionalVigFin, errs),
                Divisa = GetStr(d, EncabezadosExcelPlantillaCompras.Divisa),
                ProductKey = GetStr(d, EncabezadosExcelPlantillaCompras.ClaveProducto),
                ProductName = GetStr(d, EncabezadosExcelPlantillaCompras.Nombre).Replace(";", ","),
                ProductDescription = GetStr(d, EncabezadosExcelPlantillaCompras.Descripcion),
                Category1 = GetStr(d, EncabezadosExcelPlantillaCompras.Categoria1),
                BarCode = GetStr(d, EncabezadosExcelPlantillaCompras.CodigoBarras),
                Unit = GetStr(d, EncabezadosExcelPlantillaCompras.Unidad),
                ProductTypeID = tieneProductoServicio ? 4 : GetTipoProducto(d, EncabezadosExcelPlantillaCompras.TipoProducto),
                PriceList = GetDec(d, EncabezadosExcelPlantillaCompras.Precio, errs),
                CostPrice = GetDec(d, EncabezadosExcelPlantillaCompras.CostoPromedio, errs),
                PricePromo = GetDec(d, EncabezadosExcelPlantillaCompras.PrecioPromocional, errs),
                ClaveProdServ = ClaveProdServDeCelda(GetStr(d, EncabezadosExcelPlantillaCompras.ClaveSAT)),
                ClaveUnidad = GetStr(d, EncabezadosExcelPlantillaCompras.UnidadSAT),
                AvailableForSale = GetBool(d, EncabezadosExcelPlantillaCompras.VentaDisponible, true),
                CanSaleNegative = GetBool(d, EncabezadosExcelPlantillaCompras.StockNegativo),
                IVA = GetStr(d, EncabezadosExcelPlantillaCompras.IVA),
                ErrorLectura = errs.Count > 0 ? string.Join(" | ", errs) : null
            };
        }

        /// <summary>Resuelve el id numérico de tipo de producto desde el número en la celda.</summary>
        public static int GetTipoProducto(IDictionary<string, object?> d, string k)
        {
            // Uses GetStr, so the cell text is already trimmed and a missing cell arrives as "".
            var v = GetStr(d, k);
            // A blank or missing type cell defaults to 1.
            if (string.IsNullOrWhiteSpace(v)) return 1;
            // Only whole integers are accepted: "3" gives 3, while "3.0" or "abc" fall through.
            if (int.TryParse(v, out var n)) return n;
            // Unparseable text returns 0 and records no read error, unlike GetDec and GetFecha.
            return 0;
        }

        /// <summary>Lee el valor de una celda como string (Trim); devuelve "" si no existe o es null.</summary>
        public static string GetStr(IDictionary<string, object?> d, string k)
        {
            // A missing key and a null value are treated alike, so callers never receive null.
            if (!d.TryGetValue(k, out var v) || v == null) return "";
            // Numbers and dates are turned into text by ToString, so their appearance depends on
            // the object's own formatting.
            return v.ToString()?.Trim() ?? "";
        }

        /// <summary>A single comma with no dot that is not followed by exactly three digits is the decimal separator ("1,5").</summary>
        public static bool ComaEsDecimal(string s)
            => !s.Contains('.') && s.Count(c => c == ',') == 1 && !Regex.IsMatch(s, @",\d{3}$");

        /// <summary>Lee un decimal de la celda, soportando coma/punto decimal y separador de miles.</summary>
        public static decimal GetDec(IDictionary<string, object?> d, string k, List<string> errs)
        {
            // Absent or null cells return 0 without an error, so an empty optional price is not a
            // read failure.
            if (!d.TryGetValue(k, out var v) || v == null) return 0;
            // Los tipos numéricos nativos de la celda se convierten directamente
            switch (v)
            {
                // A double outside the decimal range, or NaN, makes this cast throw
                // OverflowException instead of recording a read error.
                case double db: return (decimal)db;
                // Decimals pass through unchanged, so no rounding is applied at this point.
                case decimal de: return de;
                // Integer cells widen to decimal without any loss.
                case int i: return i;
                // Every long also fits in decimal, so this conversion cannot overflow.
                case long l: return l;
                // Float goes through the same explicit cast as double, and its range limits apply
                // here too.
                case float f: return (decimal)f;
            }
            // Dollar signs are removed from text before parsing. A single comma with no dot that is
            // not followed by exactly three digits is the decimal separator, so "1,5" becomes "1.5";
            // any other comma is a thousands separator and is removed, so "$1,234.50" becomes "1234.50".
            var s = v.ToString()?.Trim().Replace("$", "") ?? "";
            if (ComaEsDecimal(s))
                s = s.Replace(',', '.');
            else
                s = s.Replace(",", "");
            // A cell that held only symbols, such as "$", reads as 0 with no error.
            if (s.Length == 0) return 0;
            // Un punto decimal seguido de exactamente tres dígitos puede ser un separador de miles: se rechaza
            if (s.Contains('.') && !s.Contains(',') && Regex.IsMatch(s, @"^\d+\.\d{3}$"))
            { errs.Add($"{k}: valor ambiguo '{v}' — punto decimal con 3 dígitos (¿miles?), se rechaza"); return 0; }
            // Invariant culture means only "." counts as the decimal separator: "1234.50" gives
            // 1234.50 and "1.5" gives 1.5, whereas "1.500" was already rejected by the ambiguity
            // check above.
            if (decimal.TryParse(s, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out var valor)) return valor;
            // The message quotes the original cell value, before the symbol and comma stripping,
            // so the user sees what they typed.
            errs.Add($"{k}: '{v}' no es un número válido");
            // A failed parse returns 0 and relies on ErrorLectura to mark the row; the zero itself
            // does not reveal the failure.
            return 0;
        }

        /// <summary>Lee un DateTime de la celda; soporta OADate, serie Excel numérica y texto dd/MM/yyyy o yyyy-MM-dd.</summary>
        public static DateTime? GetFecha(IDictionary<string, object?> d, string k, List<string> errs)
        {
            // Absent or null date cells give null with no error, so optional dates may be left
            // empty.
            if (!d.TryGetValue(k, out var v) || v == null) return null;
            // Fecha nativa de Excel
            if (v is DateTime dt) return dt.Date;
            // Serie numérica de Excel (días desde 1899-12-30)
            if (v is double serial && serial > 1000 && serial < 100000)
                return DateTime.FromOADate(serial).Date;
            // Anything that is not a native date, or a double in the serial range, is parsed as
            // text, so a double such as 500 becomes "500" and then fails.
            var s = v.ToString()?.Trim() ?? "";
            // Whitespace-only text counts as an empty date and produces no error.
            if (s.Length == 0) return null;
            // The patterns are tried in list order, so text that fits both day-first and
            // month-first, such as 03/04/2024, is read as 3 April; "12/31/2024" only matches
            // MM/dd/yyyy.
            if (DateTime.TryParseExact(s, new[] { "yyyy-MM-dd", "dd/MM/yyyy", "d/M/yyyy", "MM/dd/yyyy", "dd-MM-yyyy", "yyyyMMdd" },
                    System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var fecha)) return fecha.Date;
            // The message quotes the trimmed text, not the raw cell value.
            errs.Add($"{k}: '{s}' (formato de fecha inválido)");
            // An invalid date leaves the field null, the same as an empty cell, and only the
            // recorded error distinguishes the two.
            return null;
        }

        /// <summary>Rellena la clave SAT con ceros a la izquierda hasta 8 dígitos si es numérica.</summary>
        public static string? ClaveProdServDeCelda(string? s) => (s != null && System.Text.RegularExpressions.Regex.IsMatch(s, @"^\d+$")) ? s.PadLeft(8, '0') : s;

        /// <summary>Lee un booleano de la celda; acepta 1/true/si/verdadero/yes/... y 0/false/no/falso con valor por defecto configurable.</summary>
        public static bool GetBool(IDictionary<string, object?> d, string k, bool def = false)
        {
            // Absent or null cells return the caller's default, which is true for VentaDisponible
            // and false for the other flags.
            if (!d.TryGetValue(k, out var v) || v == null) return def;
            // Matching happens after trimming and lower-casing, so " SI " and "True" are both
            // recognised.
            var s = v.ToString()?.Trim().ToLowerInvariant() ?? "";
            // Uses the same true set as EsBooleanoTexto; "-1" counts as true.
            if (s is "1" or "-1" or "true" or "yes" or "verdadero" or "si" or "sí") return true;
            // Anything outside both lists is not recorded as an error.
            if (s is "false" or "0" or "no" or "falso")
                return false;
            // Unrecognised text, including "" and non-text cells whose ToString matches no listed
            // word, falls back to the default rather than to false.
            return def;
        }
    }
}
