/*
 * Normalises names, derives unique product keys from names, fills default units, and validates one
 * imported row at a time. ValidarFila returns the message of the first rule that fails, or null,
 * and checks in a fixed order so that a read error from the reader outranks every other message.
 * It needs the caller's SAT product/service and unit code sets, the company's taxes, and the
 * currency dictionary. NormalizarFila fills blank unit codes and unit names according to product
 * type, while ValidarFila itself assumes H87 only when the unit code is still blank.
 */
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ImportExcelReglas
{
    /// <summary>
    /// Example: "  caja   chica " becomes "CAJA CHICA".
    /// </summary>
    public static string NombreNormal(string s) => Regex.Replace((s ?? "").Trim().ToUpperInvariant(), @"\s+", " ");

    // Clave del producto a partir del nombre: hasta 3 piezas alfanuméricas de máx 3 caracteres (sin conectores ni piezas
    // sólo numéricas). Si la clave ya está usada se le agrega un número hasta encontrar hueco.
    public static string ClaveDeNombre(string nombre, ISet<string> usadas)
    {
        // FormD splits accented letters into a base letter plus a combining mark, so the base
        // letter survives the filter below. Example: "Café de Olla" becomes pieces CAFE and OLLA
        // once DE is dropped, giving "CAF" + "OLL" = "CAFOLL".
        var norm = (nombre ?? "").ToUpperInvariant().Normalize(System.Text.NormalizationForm.FormD);
        var sb = new System.Text.StringBuilder();
        foreach (var c in norm)
            if (char.IsLetterOrDigit(c) && c < '\u0300') sb.Append(c);          // sin diacríticos (categoría Mn), el resto alfanum
            else if (char.IsWhiteSpace(c) || c == '-' || c == '_' || c == '.') sb.Append(' ');
        // Pieces made only of digits are dropped, so "TUBO 100 MM" gives "TUBMM".
        var baseK = string.Join("", sb.ToString().Split(' ', StringSplitOptions.RemoveEmptyEntries)
                                .Where(p => !ConectoresClave.Contains(p) && !p.All(char.IsDigit))
                                .Take(3).Select(p => p.Length > 3 ? p[..3] : p));
        // This covers names with no usable pieces, such as "123" or "de la".
        if (baseK.Length == 0) baseK = "PRD";
        if (baseK.Length > 29) baseK = baseK[..29];                             // deja hueco para el sufijo numérico
        // If "CAFOLL" and "CAFOLL2" are already taken, the result is "CAFOLL3". The set is only
        // read here, so the caller must add the returned key itself.
        var k = baseK; var n = 2;
        while (usadas.Contains(k)) k = baseK + (n++);
        return k;
    }

    /// <summary>
    /// Pieces are already uppercase when compared, and single letters such as "A" or "X" are
    /// excluded as well.
    /// </summary>
    private static readonly HashSet<string> ConectoresClave = new(StringComparer.OrdinalIgnoreCase)
        { "Y","DE","DEL","LA","EL","Q","E","CON","SAN","A","B","O","U","EN","X" };

    public static void NormalizarFila(ImportRow r)
    {
        // Type 4 is treated as a service when choosing defaults.
        bool serv = r.ProductTypeID == 4;
        // Only blank values are replaced, and values that were captured are kept.
        if (string.IsNullOrWhiteSpace(r.ClaveUnidad)) r.ClaveUnidad = serv ? "E48" : "H87";
        if (string.IsNullOrWhiteSpace(r.Unit)) r.Unit = serv ? "Servicio" : "Pieza";
    }

    public static string? ValidarFila(ImportRow r, HashSet<string> cpsValidas, HashSet<string> cuValidas, ImpuestosEmpresa impuestos, IReadOnlyDictionary<string, long> monedas)
    {
        // A row that failed during reading reports that error and nothing else.
        if (!string.IsNullOrEmpty(r.ErrorLectura)) return r.ErrorLectura;
        // The key is checked before the name, so a name that produced no key is reported here.
        if (string.IsNullOrWhiteSpace(r.ProductKey)) return "Nombre sin sentido: sin letras/números suficientes para generar la Clave";
        if (string.IsNullOrWhiteSpace(r.ProductName)) return "Nombre vacío";
        if (r.ProductKey.Length > 30) return "Clave lectura rebasada: más de 30 caracteres (el límite de MProducts.Key)";
        if (r.ProductName.Length > 256) return "Nombre del producto rebasa 256 caracteres";
        if ((r.Category1 ?? "").Length > 25) return "Maestro jerarquía 1 rebasa 25 caracteres (límite de catprod)";
        if ((r.BarCode ?? "").Length > 30) return "Código de barras/modelo rebasa 30 caracteres (límite de MProducts.BarCode)";
        if ((r.Unit ?? "").Length > 30) return "Unidad rebasa 30 caracteres";
        if (r.PriceList < 0 || r.CostPrice < 0 || r.PricePromo < 0) return "Precio de venta o costo negativo";
        // A null result means the IVA text matches no configured tax, and a blank IVA gets its own
        // message.
        var imp = impuestos.Resolver(r.IVA);
        if (imp == null) return string.IsNullOrWhiteSpace(r.IVA) ? "IVA no capturado" : $"IVA '{r.IVA}' no es un impuesto configurado";
        if (!TiposProducto.Validos.Contains(r.ProductTypeID)) return "Tipo de producto no válido";
        if (r.PriceList < 0 || r.CostPrice < 0 || r.PricePromo < 0) return "Precio de venta o costo en cero o faltante";
        // The code is trimmed, must be all digits, and must be present in cpsValidas.
        var cps = (r.ClaveProdServ ?? "").Trim();
        if (cps.Length == 0) return "Clave SAT producto/servicio no capturada";
        if (!System.Text.RegularExpressions.Regex.IsMatch(cps, @"^\d+$")) return "Clave SAT producto/servicio no es numérica";
        if (!cpsValidas.Contains(cps)) return $"Clave SAT producto/servicio '{cps}' no está registrada en el catálogo SAT";
        if ((r.Category2 ?? "").Length > 25 || (r.Category3 ?? "").Length > 25 || (r.Category4 ?? "").Length > 25) return "Maestro jerarquía 2-4 rebasa 25 caracteres";
        if ((r.UnitSale ?? "").Length > 30 || (r.UnitBuy ?? "").Length > 30 || (r.UnitFiscal ?? "").Length > 30) return "Unidad de venta/compra/SAT rebasa 30 caracteres";
        if ((r.Waranty ?? "").Length > 30) return "Garantía rebasa 30 caracteres";
        if (r.QtyMinimum < 0 || r.ProductVolume < 0) return "Cantidad mínima o volumen negativo";
        if (r.QtyMinimum > 999 || r.ProductVolume > 999) return "Cantidad mínima o volumen rebasa 999 (límite de catprod)";
        // The date order is checked only when both dates are present.
        if (r.PricePromoValidFrom.HasValue && r.PricePromoValidUntil.HasValue && r.PricePromoValidFrom > r.PricePromoValidUntil) return "Vigencia de la promoción invertida: fecha desde posterior a fecha hasta";
        // Lot or serial tracking is rejected for product types 3 and 4.
        if ((r.UseLot || r.UseSerialNumber) && (r.ProductTypeID == 4 || r.ProductTypeID == 3)) return "Lote o serie en un producto tipo combo o servicio";
        var di = (r.Divisa ?? "").Trim();
        // A blank currency is allowed. Otherwise it must be a key of monedas, compared using that
        // dictionary's own comparer.
        if (di.Length > 0 && !monedas.ContainsKey(di)) return $"Divisa '{di}' no está registrada en el catálogo de monedas";
        // The unit code is uppercased before lookup, so cuValidas must hold uppercase codes.
        var cu = string.IsNullOrWhiteSpace(r.ClaveUnidad) ? "H87" : r.ClaveUnidad.Trim().ToUpperInvariant();
        if (!cuValidas.Contains(cu)) return $"Clave de unidad SAT '{cu}' no está registrada en el catálogo SAT";
        // Null means the row passed every check.
        return null;
    }
}
