/*
 * Pure rules that turn invoice data into catalogue values and checks, with no shared state, so the
 * methods can be called in any order. Currency codes, RFCs and the client's regime text are each
 * mapped on their own. TasaElegida and TasaProductoComoFraccion give rates as fractions.
 * RenglonesResumenImpuestos turns fractions back into percentages for its labels, and
 * TipoImpuestoCoherente rounds one to a percentage target. Only TipoImpuestoCoherente reports
 * failure, and it does so by throwing.
 */
using System.Globalization;
using System.Text.RegularExpressions;

namespace SynoBex.Modulos.Facturacion.Servicios;

/// <summary>
/// Reglas de negocio de la edición de facturas, aisladas de la base de datos.
/// </summary>
public static class FacturasEdicionReglas
{
    /// <summary>
    /// Identificador de moneda de una moneda conocida, o <see langword="null" /> si no lo es.
    /// </summary>
    public static long? MonedaConocida(string monedaCode)
    {
        // Upper-casing first makes "usd" and "USD" hit the same arm; any unlisted code yields null
        // instead of an error.
        var codigo = monedaCode.ToUpperInvariant();

        return codigo switch
        {
            "MXN" => 3,
            "USD" => 2,
            "EUR" => 1,
            _ => null,
        };
    }

    /// <summary>
    /// RFC genérico.
    /// </summary>
    public static bool EsRfcGenerico(string rfc) =>
        string.Equals(rfc, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
        || string.Equals(rfc, "XEXX010101000", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Régimen fiscal del receptor. Sin RFC se usa 616; si no, el código de tres dígitos se toma
    /// del texto del régimen del cliente. Si no se puede derivar, se devuelve null.
    /// </summary>
    public static string? RegimenDelCliente(string rfc, string regimenCliente)
    {
        // A null or empty RFC returns before the regime text is read, so that text is ignored.
        if (string.IsNullOrEmpty(rfc))
            return "616";

        // The match is case-sensitive and needs "Cod", one character, "sat", optional spaces
        // around a colon and three digits; "Cod.sat: 601" yields "601". A null regime text is
        // matched as empty and gives null.
        var match = Regex.Match(regimenCliente ?? "", @"Cod\.sat\s*:\s*(\d{3})");

        return match.Success ? match.Groups[1].Value : null;
    }

    /// <summary>
    /// Tasa, traslado y cuota de IEPS de un renglón según su tipo de impuesto. Si el tipo no da
    /// tasa y no es IEPS, se toma el impuesto en pantalla cuando está entre 0 y 1.
    /// </summary>
    public static (decimal? Tasa, decimal Traslado, decimal IepsCuota) TasaElegida(
        string? tipoImp,
        decimal? tasaIeps,
        decimal? taxPercPantalla)
    {
        decimal? tasa = null;
        var traslado = 0m;
        var cuotaIeps = 0m;
        // A null tipoImp becomes empty here, so no branch below matches it.
        var tipo = (tipoImp ?? "").ToUpperInvariant();

        if (tipo is "IVA16") { tasa = 0.16m; traslado = 16m; }
        else if (tipo is "IVA0" or "IVAEX16") { tasa = 0m; traslado = 0m; }
        else if (tipo == "IEPS"
                 && tasaIeps.HasValue)
        {
            // The IEPS value arrives as a percentage: tasaIeps 8 gives tasa 0.08 and cuota 8,
            // while traslado stays 0. With no tasaIeps, tasa stays null and the fallback below is
            // still blocked.
            tasa = tasaIeps.Value / 100m;
            cuotaIeps = tasaIeps.Value;
        }

        // The fallback needs an unset rate, a type other than IEPS and a screen value already
        // fractional: 0.16 gives tasa 0.16 and traslado 16, while 16 leaves tasa null.
        if (tasa is null
            && !string.Equals(tipoImp, "IEPS", StringComparison.OrdinalIgnoreCase)
            && taxPercPantalla.HasValue
            && taxPercPantalla.Value is >= 0m and <= 1m)
        {
            tasa = taxPercPantalla.Value;
            traslado = taxPercPantalla.Value * 100m;
        }

        return (tasa, traslado, cuotaIeps);
    }

    /// <summary>
    /// Tasa del producto en base fraccionaria: los valores mayores que 1 se toman como
    /// porcentaje.
    /// </summary>
    public static decimal TasaProductoComoFraccion(decimal taxPerc) =>
        taxPerc > 1 ? taxPerc / 100.0m : taxPerc;

    /// <summary>
    /// Nombre y clave SAT de una retención según su impuesto.
    /// </summary>
    public static (string Nombre, string Clave) NombreRetencion(int taxId, string taxName) =>
        taxId switch
        {
            1 => ("ISR", "001"),
            3 => ("IEPS", "003"),
            _ => (taxName, "002"),
        };

    /// <summary>
    /// Renglones del resumen de impuestos: uno por cada tasa y, después, uno por cada retención,
    /// ordenadas por nombre.
    /// </summary>
    public static List<(string Nombre, decimal P)> RenglonesResumenImpuestos(
        IReadOnlyList<(decimal Tasa, decimal Monto, string Clave)> tasas,
        IReadOnlyDictionary<string, decimal> retencionPorNombre)
    {
        // Sorting by name makes the retention rows come out in a set order instead of the
        // dictionary's enumeration order.
        var retenciones = retencionPorNombre
            .OrderBy(k => k.Key)
            .ToList();

        var filas = new List<(string Nombre, decimal P)>();

        // The loop runs at least once, so empty inputs still give one row with an empty name and a
        // zero amount.
        for (var i = 0; i < Math.Max(tasas.Count + retenciones.Count, 1); i++)
        {
            var nombre = "";
            var monto = 0m;

            if (i < tasas.Count)
            {
                var (tasa, m, clave) = tasas[i];
                // A blank key becomes "002"; with tasa 0.16 the label is "002 TRASLADO - 16%
                // TASA", and a rate of zero or below gives "002 TASA - EXENTO".
                var claveNorm = string.IsNullOrWhiteSpace(clave) ? "002" : clave.Trim();
                nombre = tasa > 0
                    ? $"{claveNorm} TRASLADO - {(tasa * 100m).ToString("0.##", CultureInfo.InvariantCulture)}% TASA"
                    : $"{claveNorm} TASA - EXENTO";
                monto = m;
            }
            else if (i - tasas.Count < retenciones.Count)
            {
                // Retentions are indexed after the rates: with 2 rates, i = 2 reads
                // retenciones[0].
                nombre = retenciones[i - tasas.Count].Key;
                monto = retenciones[i - tasas.Count].Value;
            }

            filas.Add((nombre, monto));
        }

        return filas;
    }

    /// <summary>
    /// Tipo de impuesto cuyo único traslado coincide con la tasa y con las mismas retenciones;
    /// no acepta «mezclar tipos».
    /// </summary>
    public static int TipoImpuestoCoherente(
        IReadOnlyList<(int Tt, long TaxId, int TaxType, int EsRet, decimal Tasa, string Tax)> items,
        int tipoActual,
        decimal tasa,
        string? tipoImp,
        string partida)
    {
        // The target is in percent, rounded to four places: tasa 0.16 gives 16.0000.
        var objetivo = Math.Round(tasa * 100m, 4);

        // true means exempt wanted (IVAEX16), false means non-exempt (IVA0), and null means no
        // preference.
        var quiereExento = string.Equals(tipoImp, "IVAEX16", StringComparison.OrdinalIgnoreCase)
            ? true
            : string.Equals(tipoImp, "IVA0", StringComparison.OrdinalIgnoreCase)
                ? false
                : (bool?)null;

        List<(int Tt, long TaxId, int TaxType, int EsRet, decimal Tasa, string Tax)> Traslados(int tt) =>
            items.Where(i => i.Tt == tt && i.EsRet == 0 && i.TaxType == 1).ToList();

        // A type matches only with exactly one transfer within 0.01 of the target. At a zero
        // target with a preference, the tax name must contain "EXENTO" exactly when exemption is
        // wanted.
        bool Exacta(int tt) =>
            Traslados(tt) is [var d]
            && Math.Abs(d.Tasa - objetivo) <= 0.01m
            && (objetivo != 0m || quiereExento is null || quiereExento.Value == (d.Tax.IndexOf("EXENTO", StringComparison.OrdinalIgnoreCase) >= 0));

        if (Exacta(tipoActual)) return tipoActual;

        // At a zero target with no preference, a current type that exists but has no transfers is
        // kept.
        if (objetivo == 0m
            && quiereExento is null
            && items.Any(i => i.Tt == tipoActual)
            && Traslados(tipoActual) is [])
        {
            return tipoActual;
        }

        // Sorted retention ids of the current type; SequenceEqual below compares them as a list,
        // so duplicates count.
        var retActual = items.Where(i => i.Tt == tipoActual && i.EsRet != 0)
            .Select(i => i.TaxId).OrderBy(x => x).ToList();

        // A candidate type needs an exact match, no other non-retention lines and the same
        // retentions. Ties go to the fewest lines, then the lowest id.
        if (items.Select(i => i.Tt).Distinct()
            .Where(tt => Exacta(tt)
                && !items.Any(i => i.Tt == tt && i.EsRet == 0 && i.TaxType != 1)
                && items.Where(i => i.Tt == tt && i.EsRet != 0).Select(i => i.TaxId).OrderBy(x => x).SequenceEqual(retActual))
            .OrderBy(tt => items.Count(i => i.Tt == tt))
            .ThenBy(tt => tt)
            .Select(tt => (int?)tt)
            .FirstOrDefault() is int algun)
        {
            return algun;
        }

        var coincidientes = retActual.Count > 0 ? " y el mismo conjunto de retenciones" : "";

        throw new InvalidOperationException(
            $"Partida {partida}: ninguna tasa del producto coincide con el {objetivo:0.##}% " +
            $"del impuesto{coincidientes}, con el tipo y la exención indicados. Corrija el " +
            "producto o el impuesto antes de guardar; así no se mezclan tasas.");
    }
}
