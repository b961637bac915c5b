/*
 * Merges one imported spreadsheet product row with the product's current server values and works
 * out what an update would change. Calcular first builds the merged ImportRow. For each field the
 * file filled in, it takes the file's value. For every other field it keeps the server value,
 * normalized. Typed local helpers then compare old and new values per field. Each helper routes
 * through Add, which records a before/after CambioImport for preview and the column value to write
 * in Set, but only when the two values differ. After all fields are compared, hard rules on Kardex
 * and Componentes can set Error for the whole row, while Cambios and Set stay filled.
 */
using System.Globalization;
using System.Linq;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>Valores actuales del producto en servidor (solo las columnas de import).</summary>
public sealed class ProductoImportActual
{
    public long ProductID { get; set; }
    public string? ProductKey { get; set; }
    public string ProductName { get; set; }
    public string? ProductDescription { get; set; }
    public string? Category1 { get; set; }
    public string? Category2 { get; set; }
    public string? Category3 { get; set; }
    public string? Category4 { get; set; }
    public string? BarCode { get; set; }
    public string Unit { get; set; }
    public string? UnitSale { get; set; }
    public string? UnitBuy { get; set; }
    public string? UnitFiscal { get; set; }
    public string? Waranty { get; set; }
    public string? ClaveProdServ { get; set; }
    public string? ClaveUnidad { get; set; }
    public int ProductTypeID { get; set; }
    public double? PriceList { get; set; }
    public double? CostPrice { get; set; }
    public double? PricePromo { get; set; }
    public double? QtyMinimum { get; set; }
    public double? ProductVolume { get; set; }
    public bool? AvailableForSale { get; set; }
    public bool? CanSaleNegative { get; set; }
    public bool? NewProduct { get; set; }
    public bool? ProductIsDemo { get; set; }
    public bool? UseLot { get; set; }
    public bool? UseSerialNumber { get; set; }
    public DateTime? DiscontinuedOn { get; set; }
    public DateTime? PricePromoValidFrom { get; set; }
    public DateTime? PricePromoValidUntil { get; set; }
    public long? TaxTypeID { get; set; }
    public long? CurrencyID { get; set; }
    /// <summary>
    /// Compared only against 1 in Calcular; a value of 1 forbids changing the product type, UseLot
    /// or UseSerialNumber.
    /// </summary>
    public int Kardex { get; set; }
    /// <summary>
    /// Any count above zero blocks changing the type of a product whose current ProductTypeID is 3.
    /// </summary>
    public int Componentes { get; set; }
}

/// <summary>Un cambio "antes → después" para mostrar en preview.</summary>
public sealed class CambioImport
{
    /// <summary>
    /// Defaults to empty so a change built without a field name never holds null.
    /// </summary>
    public string Campo { get; set; } = "";
    public string? Antes { get; set; }
    public string? Despues { get; set; }
}

/// <summary>Resultado de combinar un ImportRow con el producto actual.</summary>
public sealed class ResultadoActualizacion
{
    /// <summary>ImportRow final tras aplicar la regla de solo-poblados.</summary>
    public ImportRow Combinado { get; set; } = new();
    /// <summary>Valores realmente cambiados — lo que se muestra en preview.</summary>
    public List<CambioImport> Cambios { get; } = new();
    /// <summary>Columnas a escribir en productinfo; clave = nombre de columna.</summary>
    public Dictionary<string, object?> Set { get; } = new();
    /// <summary>Error que impide actualizar esta fila (artículo con Kardex, etc.).</summary>
    public string? Error { get; set; }
}

/// <summary>
/// Núcleo puro de la importación en modo actualización: combina el Excel con el
/// producto de servidor respetando la regla "solo actualiza lo poblado".
/// </summary>
public static class ProductoImportActualizacion
{
    /// <summary>
    /// Null and whitespace-only input both become "", so null and blank compare equal.
    /// </summary>
    private static string P(string? s) => (s ?? "").Trim();
    /// <summary>
    /// Formats to the second in invariant culture; null stays null, and Add treats null as "".
    /// </summary>
    private static string? D(DateTime? d) => d.HasValue ? d.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : null;
    /// <summary>
    /// Null becomes 0 before rounding to six places. A NaN, infinite or out-of-range double throws
    /// OverflowException in the decimal cast.
    /// </summary>
    private static decimal I(double? d) => Math.Round((decimal)(d ?? 0), 6);

    public static ResultadoActualizacion Calcular(ImportRow f, ProductoImportActual a,
        ImpuestosEmpresa imp, IReadOnlyDictionary<string, long> monedas)
    {
        // A null CamposConValor gives an empty set, so every field keeps its server value and no
        // change is recorded. Field names match case-sensitively.
        var campos = new HashSet<string>(f.CamposConValor ?? new(), StringComparer.Ordinal);
        // In the merged row, ProductKey always comes from the server. Unpopulated fields fall back
        // to normalized server values: money fields go through I, QtyMinimum and ProductVolume are
        // floored at 0, null booleans become false, and an invalid type becomes 1. IVA falls back
        // to the current tax label from tipoAct, and Divisa falls back to "". tipoAct treats a
        // null TaxTypeID as 0 and has a null label when no type matches.
        bool Has(string c) => campos.Contains(c);
        // Tasa IVA actual del producto.
        var tipoAct = imp.Tipos.FirstOrDefault(t => t.Item1 == a.TaxTypeID.GetValueOrDefault());

        // ── Combinado: campo poblado ? Excel : valor actual ──
        var m = new ImportRow
        {
            ProductKey        = P(a.ProductKey),
            ProductName       = Has("ProductName")        ? f.ProductName        : P(a.ProductName),
            ProductDescription = Has("ProductDescription")? f.ProductDescription : a.ProductDescription,
            Category1         = Has("Category1")          ? f.Category1          : a.Category1,
            Category2         = Has("Category2")          ? f.Category2          : a.Category2,
            Category3         = Has("Category3")          ? f.Category3          : a.Category3,
            Category4         = Has("Category4")          ? f.Category4          : a.Category4,
            BarCode           = Has("BarCode")            ? f.BarCode            : a.BarCode,
            Unit              = Has("Unit")               ? f.Unit               : a.Unit,
            UnitSale          = Has("UnitSale")           ? f.UnitSale           : a.UnitSale,
            UnitBuy           = Has("UnitBuy")            ? f.UnitBuy            : a.UnitBuy,
            UnitFiscal        = Has("UnitFiscal")         ? f.UnitFiscal         : a.UnitFiscal,
            Waranty           = Has("Waranty")            ? f.Waranty            : a.Waranty,
            ClaveProdServ     = Has("ClaveProdServ")      ? f.ClaveProdServ      : a.ClaveProdServ,
            ClaveUnidad       = Has("ClaveUnidad")        ? f.ClaveUnidad        : a.ClaveUnidad,
            ProductTypeID     = Has("ProductTypeID")      ? f.ProductTypeID      :
                                TiposProducto.Validos.Contains(a.ProductTypeID) ? a.ProductTypeID : 1L,
            PriceList         = Has("PriceList")          ? f.PriceList          : I(a.PriceList),
            CostPrice         = Has("CostPrice")          ? f.CostPrice          : I(a.CostPrice),
            PricePromo        = Has("PricePromo")         ? f.PricePromo         : I(a.PricePromo),
            QtyMinimum        = Has("QtyMinimum")         ? f.QtyMinimum         : Math.Max(0, I(a.QtyMinimum)),
            ProductVolume     = Has("ProductVolume")      ? f.ProductVolume      : Math.Max(0, I(a.ProductVolume)),
            AvailableForSale  = Has("AvailableForSale")   ? f.AvailableForSale   : a.AvailableForSale ?? false,
            CanSaleNegative   = Has("CanSaleNegative")    ? f.CanSaleNegative    : a.CanSaleNegative ?? false,
            NewProduct        = Has("NewProduct")         ? f.NewProduct         : a.NewProduct ?? false,
            ProductIsDemo     = Has("ProductIsDemo")      ? f.ProductIsDemo      : a.ProductIsDemo ?? false,
            UseLot            = Has("UseLot")             ? f.UseLot             : a.UseLot ?? false,
            UseSerialNumber   = Has("UseSerialNumber")    ? f.UseSerialNumber    : a.UseSerialNumber ?? false,
            DiscontinuedOn    = Has("DiscontinuedOn")     ? f.DiscontinuedOn     : a.DiscontinuedOn,
            PricePromoValidFrom  = Has("PricePromoValidFrom")  ? f.PricePromoValidFrom  : a.PricePromoValidFrom,
            PricePromoValidUntil = Has("PricePromoValidUntil") ? f.PricePromoValidUntil : a.PricePromoValidUntil,
            IVA               = Has("IVA")                ? f.IVA                : tipoAct.Item2 ?? "",
            Divisa            = Has("Divisa")             ? f.Divisa             : "",
            ErrorLectura      = f.ErrorLectura,
            CamposConValor    = f.CamposConValor,
        };

        // Cambios and Set start empty and are filled only by Add and the type, IVA and Divisa
        // blocks below.
        var res = new ResultadoActualizacion { Combinado = m };

        // Comparación lógica de texto con tolerancia a blancos y a null.
        void Txt(string campo, string? actual, string? nuevo, int max)
        {
            // Fields the file left empty are skipped, so they never overwrite server data.
            if (!Has(campo)) return;
            var n = P(nuevo);
            // The new value is trimmed and then cut to max before comparing, so "  Abcd " with max
            // 3 becomes "Abc". The current value is only trimmed.
            if (n.Length > max) n = n[..max];
            // The truncated text is both the preview value and the value written, under a column
            // named like the field.
            Add(campo, P(actual), n, campo, n);
        }
        void Num(string campo, double? actual, decimal nuevo)
        {
            if (!Has(campo)) return;
            // Both sides are compared as text rounded to six decimals, so 10.0000001 against 10
            // gives "10" twice and no change. A null current value reads as "0".
            Add(campo, I(actual).ToString("0.######", CultureInfo.InvariantCulture),
                Math.Round(nuevo, 6).ToString("0.######", CultureInfo.InvariantCulture),
                campo, (double)nuevo);
        }
        void Bol(string campo, bool? actual, bool nuevo)
        {
            if (!Has(campo)) return;
            // A null current value shows as "No", so an import of false over null records nothing.
            Add(campo, actual == true ? "Sí" : "No", nuevo ? "Sí" : "No", campo, nuevo);
        }
        void Fec(string campo, DateTime? actual, DateTime? nuevo)
        {
            if (!Has(campo)) return;
            // Compared to the second, so differences in milliseconds are not a change.
            Add(campo, D(actual), D(nuevo), campo, nuevo);
        }

        // ── Texto ──
        Txt("ProductName",        a.ProductName,        f.ProductName, 200);
        Txt("ProductDescription", a.ProductDescription, f.ProductDescription, 500);
        Txt("Category1", a.Category1, f.Category1, 50);
        Txt("Category2", a.Category2, f.Category2, 50);
        Txt("Category3", a.Category3, f.Category3, 50);
        Txt("Category4", a.Category4, f.Category4, 50);
        Txt("BarCode", a.BarCode, f.BarCode, 50);
        Txt("Unit", a.Unit, f.Unit, 50);
        Txt("UnitSale", a.UnitSale, f.UnitSale, 50);
        Txt("UnitBuy", a.UnitBuy, f.UnitBuy, 50);
        Txt("UnitFiscal", a.UnitFiscal, f.UnitFiscal, 50);
        Txt("Waranty", a.Waranty, f.Waranty, 50);
        // Unlike Txt, no length cap is applied to ClaveProdServ.
        if (Has("ClaveProdServ"))
            Add("ClaveProdServ", P(a.ClaveProdServ), P(f.ClaveProdServ), "ClaveProdServ", P(f.ClaveProdServ));
        // Both sides are upper-cased, so "h87" over "H87" is not a change, and the value written
        // is upper case.
        if (Has("ClaveUnidad"))
            Add("ClaveUnidad", P(a.ClaveUnidad).ToUpperInvariant(), P(f.ClaveUnidad).ToUpperInvariant(),
                "ClaveUnidad", P(f.ClaveUnidad).ToUpperInvariant());

        // ── Numérico ──
        Num("PriceList", a.PriceList, f.PriceList);
        Num("CostPrice", a.CostPrice, f.CostPrice);
        Num("PricePromo", a.PricePromo, f.PricePromo);
        Num("QtyMinimum", a.QtyMinimum, f.QtyMinimum);
        Num("ProductVolume", a.ProductVolume, f.ProductVolume);

        // ── Booleano ──
        Bol("AvailableForSale",  a.AvailableForSale,  f.AvailableForSale);
        Bol("CanSaleNegative",   a.CanSaleNegative,   f.CanSaleNegative);
        Bol("NewProduct",        a.NewProduct,        f.NewProduct);
        Bol("ProductIsDemo",     a.ProductIsDemo,     f.ProductIsDemo);
        Bol("UseLot",            a.UseLot,            f.UseLot);
        Bol("UseSerialNumber",   a.UseSerialNumber,   f.UseSerialNumber);

        // ── Fechas ──
        Fec("DiscontinuedOn",    a.DiscontinuedOn,    f.DiscontinuedOn);
        Fec("PricePromoValidFrom",  a.PricePromoValidFrom,  f.PricePromoValidFrom);
        Fec("PricePromoValidUntil", a.PricePromoValidUntil, f.PricePromoValidUntil);

        // ── Tipo ──
        if (Has("ProductTypeID") && f.ProductTypeID != a.ProductTypeID)
        {
            // Compared numerically instead of through Add, so the preview shows the raw type ids.
            res.Cambios.Add(new CambioImport { Campo = "ProductTypeID", Antes = a.ProductTypeID.ToString(), Despues = f.ProductTypeID.ToString() });
            res.Set["ProductTypeID"] = f.ProductTypeID;
            // IsAService is written together with every type change; it is true only for type 4.
            res.Set["IsAService"] = f.ProductTypeID == 4L;
        }

        // ── IVA: resolver contra la tasa actual ──
        if (Has("IVA"))
        {
            // An IVA text that Resolver cannot map yields null and is ignored without error. So is
            // a rate equal to the current TaxTypeID.
            var tasa = imp.Resolver(f.IVA);
            if (tasa is not null && tasa.Value.Id != a.TaxTypeID.GetValueOrDefault())
            {
                // When the current tax type has no label in Tipos, the preview shows its numeric
                // id instead.
                var antes = tipoAct.Item2 ?? a.TaxTypeID.GetValueOrDefault().ToString();
                // First assumes the resolved TaxTypeID is listed in imp.Tipos; otherwise it
                // throws.
                res.Cambios.Add(new CambioImport { Campo = "IVA", Antes = antes, Despues = imp.Tipos.First(t => t.Item1 == tasa.Value.Id).Item2 });
                res.Set["TaxTypeID"] = tasa.Value.Id;
                // Iva is written together with TaxTypeID, as a double percentage.
                res.Set["Iva"] = (double)tasa.Value.Tasa;
            }
        }

        // ── Divisa ──
        if (Has("Divisa"))
        {
            var div = P(f.Divisa);
            // Blank codes, codes missing from monedas, and codes for the current currency (null
            // treated as 0) change nothing.
            if (div.Length > 0 && monedas.TryGetValue(div, out var cur) && cur != a.CurrencyID.GetValueOrDefault())
            {
                // For the "before" label, it looks for a three-character key mapped to the current
                // id. Failing that, it shows the numeric id.
                var antes = monedas.FirstOrDefault(m => m.Value == a.CurrencyID.GetValueOrDefault() && m.Key.Length == 3).Key ?? (a.CurrencyID.GetValueOrDefault().ToString());
                res.Cambios.Add(new CambioImport { Campo = "Divisa", Antes = antes, Despues = div.ToUpperInvariant() });
                res.Set["CurrencyID"] = cur;
            }
        }

        // ── Reglas duras (bloquean la fila, no solo el campo) ──
        var cambiaTipo = res.Set.ContainsKey("ProductTypeID");
        // These checks run after every field is compared, so they see the complete Set. The row
        // still returns its Cambios and Set, and callers must check Error before writing.
        if (a.Kardex == 1 && (cambiaTipo || res.Set.ContainsKey("UseLot") || res.Set.ContainsKey("UseSerialNumber")))
            res.Error = "No se puede exponibilizar/cambiar un artículo con KARDEX";
        else if (cambiaTipo && a.ProductTypeID == 3 && a.Componentes > 0)
            res.Error = "Los componentes del Producto Asociado deben darse de baja primero";

        // The local function Add below is declared after return but is in scope for the whole
        // method.
        return res;

        // ── helper: registra el cambio y lo deja listo para escribir ──
        void Add(string campo, string? antes, string? despues, string columna, object? valor)
        {
            // Comparison is ordinal and case-sensitive, and null equals "", so only real text
            // differences are recorded.
            if (string.Equals(antes ?? "", despues ?? "", StringComparison.Ordinal)) return;
            res.Cambios.Add(new CambioImport { Campo = campo, Antes = antes, Despues = despues });
            // The column key is indexed, not added, so a later write to the same column replaces
            // the value instead of throwing.
            res.Set[columna] = valor;
        }
    }
}
