/*
 * Turns a decimal amount into upper-case Spanish words followed by the cents as NN/100, for pesos
 * and a few foreign currencies. Both public methods split the amount into whole units and
 * two-digit cents the same way, then build the words with the recursive Convert, which composes
 * them from the three word tables.
 */
using System;
using System.Globalization;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Conversión de montos a texto en español (importe con letra).
/// </summary>
public static class NumeroALetrasHelper
{
    /// <summary>
    /// Indexed directly by values 0 to 29, so the irregular forms up to VEINTINUEVE need no
    /// composing. Index 1 is the short form UN, which also gives VEINTIÚN MIL.
    /// </summary>
    private static readonly string[] _unidades = {
        "", "UN", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE",
        "DIEZ", "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISÉIS", "DIECISIETE",
        "DIECIOCHO", "DIECINUEVE", "VEINTE", "VEINTIÚN", "VEINTIDÓS", "VEINTITRÉS",
        "VEINTICUATRO", "VEINTICINCO", "VEINTISÉIS", "VEINTISIETE", "VEINTIOCHO",
        "VEINTINUEVE"};
    /// <summary>
    /// Indexed by the tens digit; entries 0 to 2 are empty because numbers under 30 come from
    /// _unidades.
    /// </summary>
    private static readonly string[] _decenas = {
        "", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"};
    /// <summary>
    /// Index 1 is CIENTO; exactly 100 is handled separately as CIEN.
    /// </summary>
    private static readonly string[] _centenas = {
        "", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS",
        "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"};

    public static string ConvertirPesos(decimal monto, string moneda = "PESOS")
    {
        long entero = (long)Math.Floor(monto);
        // Cents round half away from zero: 10.005 leaves 0.5, which rounds to 1, giving DIEZ PESOS
        // 01/100 M.N.
        int centavos = (int)Math.Round((monto - entero) * 100, MidpointRounding.AwayFromZero);
        // A fraction of .995 or more rounds to 100 cents and carries into the units, so 0.999
        // becomes UN PESO 00/100 M.N.
        if (centavos == 100) { entero++; centavos = 0; }
        string letra = entero == 0 ? "CERO" : Convert(entero);
        // The singular is used only for exactly one and only with the default currency word.
        if (entero == 1 && moneda == "PESOS") moneda = "PESO";
        // Example: 1234.56 gives MIL DOSCIENTOS TREINTA Y CUATRO PESOS 56/100 M.N.
        return $"{letra} {moneda} {centavos:00}/100 M.N.";
    }

    public static string Convertir(decimal monto, string moneda) => ConvertirMoneda(monto, moneda);

    /// <summary>
    /// Convierte un monto a texto según el símbolo internacional de la moneda:
    /// MXN/vacío → pesos; USD, EUR y ZAR con su nombre; cualquier otro símbolo tal cual.
    /// </summary>
    public static string ConvertirMoneda(decimal monto, string intlSymbol)
    {
        string k = (intlSymbol ?? "").Trim().ToUpperInvariant();
        // Empty input or a Mexican code is passed to ConvertirPesos, which adds the M.N. suffix.
        if (k == "" || k == "MXN" || k == "MX" || k == "MEX") return ConvertirPesos(monto);

        long entero = (long)Math.Floor(monto);
        int centavos = (int)Math.Round((monto - entero) * 100, MidpointRounding.AwayFromZero);
        if (centavos == 100) { entero++; centavos = 0; }
        string letra = entero == 0 ? "CERO" : Convert(entero);
        string singular, plural;
        switch (k)
        {
            case "USD": singular = "DÓLAR USA";  plural = "DÓLARES USA";  break;
            case "EUR": singular = "EURO";       plural = "EUROS";        break;
            case "ZAR": singular = "RAND";       plural = "RANDS";        break;
            // An unknown code is used as its own word, so 2 GBP gives DOS GBP 00/100 GBP.
            default:    singular = k;            plural = k;              break;
        }
        // The code itself, not M.N., follows the cents: 1 USD gives UN DÓLAR USA 00/100 USD.
        return $"{letra} {(entero == 1 ? singular : plural)} {centavos:00}/100 {k}";
    }

    private static string Convert(long n)
    {
        if (n == 0) return "";
        if (n < 30) return _unidades[n];
        // For 34, tens digit 3 gives TREINTA and units digit 4 adds Y CUATRO.
        if (n < 100) { int u = (int)(n / 10), r = (int)(n % 10); return _decenas[u] + (r > 0 ? " Y " + _unidades[r] : ""); }
        if (n == 100) return "CIEN";
        // The hundreds word plus the converted rest: 234 gives DOSCIENTOS TREINTA Y CUATRO.
        if (n < 1_000) return _centenas[n / 100] + (n % 100 > 0 ? " " + Convert(n % 100) : "");
        // Numbers from 1000 to 1999 start with a bare MIL, never UN MIL: 1234 gives MIL DOSCIENTOS
        // TREINTA Y CUATRO.
        if (n < 2_000) return "MIL" + (n % 1_000 > 0 ? " " + Convert(n % 1_000) : "");
        // The thousands count is converted recursively: 21000 gives VEINTIÚN MIL.
        if (n < 1_000_000) { long m = n / 1_000; string mil = m == 1 ? "MIL" : Convert(m) + " MIL"; long r = n % 1_000; return mil + (r > 0 ? " " + Convert(r) : ""); }
        // 1,000,000 gives UN MILLÓN; 2,500,000 gives DOS MILLONES QUINIENTOS MIL.
        if (n < 1_000_000_000) { long mm = n / 1_000_000; string mill = Convert(mm) + (mm == 1 ? " MILLÓN" : " MILLONES"); long r = n % 1_000_000; return mill + (r > 0 ? " " + Convert(r) : ""); }
        // Amounts of one billion or more come back as plain digits.
        return n.ToString(CultureInfo.InvariantCulture);
    }
}
