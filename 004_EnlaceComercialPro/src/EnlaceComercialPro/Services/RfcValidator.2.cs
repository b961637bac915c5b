/*
 * Checks a Mexican RFC string and reports the outcome in a ResultadoValidacion rather than
 * throwing. Validar normalizes the input and accepts two fixed generic codes outright. It then
 * rejects by length, by pattern, by month and day, and finally by a modulo-11 check character
 * computed in ValidarDigitoVerificador. Each rejection returns at once with its message, so only
 * the first failing rule is reported. The static regex is compiled once and shared by every call.
 */
using System;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Validador de estructura y dígito verificador de RFCs mexicanos.
/// Implementa el algoritmo oficial del SAT.
/// </summary>
public static class RfcValidator
{
    /// <summary>
    /// Groups: 1 is the 3 or 4 letters, 2 the year, 3 the month, 4 the day, 5 two alphanumerics,
    /// and 6 a final A or digit. Three letters give 12 characters and four give 13. The year is
    /// never range-checked.
    /// </summary>
    private static readonly Regex RfcRegex = new Regex(
        @"^([A-ZÑ&]{3,4})(\d{2})(\d{2})(\d{2})([A-Z0-9]{2})([A0-9])$",
        RegexOptions.IgnoreCase | RegexOptions.Compiled);

    // RFCs genéricos válidos del SAT (público en general, extranjero)
    private static readonly string[] RfcsGenericos =
    {
        "XAXX010101000",  // Público en general
        "XEXX010101000",  // Extranjero
    };

    /// <summary>
    /// EsValido defaults to false, so every early return is an invalid result.
    /// </summary>
    public class ResultadoValidacion
    {
        public bool EsValido { get; set; }
        public string? Mensaje { get; set; }
        public string? TipoPersona { get; set; }  // "PF", "PM" o "GENÉRICO"
        public bool EsGenerico { get; set; }
        public string? Rfc { get; set; }
    }

    public static ResultadoValidacion Validar(string? rfc)
    {
        var resultado = new ResultadoValidacion();

        // Null, empty or blank input stops here with Rfc left null.
        if (string.IsNullOrWhiteSpace(rfc))
        {
            resultado.Mensaje = "RFC vacío.";
            return resultado;
        }

        // Example: " abc-010203-xy5 " becomes "ABC010203XY5", so hyphenated or spaced input is
        // checked in compact upper-case form.
        var rfcLimpio = rfc.Trim().ToUpperInvariant().Replace(" ", "").Replace("-", "");
        resultado.Rfc = rfcLimpio;

        // Caso 1: genéricos
        foreach (var generico in RfcsGenericos)
        {
            // Matching uses the cleaned string, so lower-case or hyphenated generic codes also
            // match and skip every later check.
            if (rfcLimpio == generico)
            {
                resultado.EsValido = true;
                resultado.EsGenerico = true;
                resultado.TipoPersona = "GENÉRICO";
                resultado.Mensaje = "RFC genérico válido (público en general / extranjero).";
                return resultado;
            }
        }

        // Caso 2: longitud válida (12 PM, 13 PF)
        if (rfcLimpio.Length != 12 && rfcLimpio.Length != 13)
        {
            // This runs before the regex so that a wrong length gets its own message instead of
            // the generic structure one.
            resultado.Mensaje = $"Longitud inválida ({rfcLimpio.Length}). Persona Moral: 12, Persona Física: 13.";
            return resultado;
        }

        // Caso 3: estructura por regex
        var match = RfcRegex.Match(rfcLimpio);
        if (!match.Success)
        {
            resultado.Mensaje = "Estructura RFC inválida. Formato esperado: 3 o 4 letras + AAMMDD + 3 alfanuméricos.";
            return resultado;
        }

        // After a match both groups are two digits, so TryParse succeeds and only the range checks
        // can reject, e.g. month 00 or 13.
        var mes = match.Groups[3].Value;
        var dia = match.Groups[4].Value;

        // Validar fecha
        if (!int.TryParse(mes, out var mesInt) || mesInt < 1 || mesInt > 12)
        {
            resultado.Mensaje = $"Mes inválido en RFC ({mes}).";
            return resultado;
        }

        // Any month accepts days 1 to 31, so a day of 31 in month 02 passes this step.
        if (!int.TryParse(dia, out var diaInt) || diaInt < 1 || diaInt > 31)
        {
            resultado.Mensaje = $"Día inválido en RFC ({dia}).";
            return resultado;
        }

        // This is set before the check-digit test, so a result that fails there still reports PM
        // or PF with EsValido false.
        resultado.TipoPersona = rfcLimpio.Length == 12 ? "PM" : "PF";

        // Caso 4: validar dígito verificador (homoclave)
        if (!ValidarDigitoVerificador(rfcLimpio))
        {
            resultado.Mensaje = "El dígito verificador (homoclave) no coincide con el algoritmo SAT.";
            return resultado;
        }

        resultado.EsValido = true;
        resultado.Mensaje = $"RFC válido ({(resultado.TipoPersona == "PM" ? "Persona Moral" : "Persona Física")}).";
        return resultado;
    }

    /// <summary>
    /// Algoritmo oficial de dígito verificador del SAT (módulo 11).
    /// </summary>
    private static bool ValidarDigitoVerificador(string rfc)
    {
        try
        {
            // Para PM de 12 caracteres, se le pone un espacio al inicio para completar 13
            var rfc13 = rfc.Length == 12 ? " " + rfc : rfc;

            // Each character is worth its index: digits 0–9, A–N 10–23, & 24, O–Z 25–36, space 37,
            // Ñ 38. Any other character fails the check.
            const string diccionario = "0123456789ABCDEFGHIJKLMN&OPQRSTUVWXYZ Ñ";
            int suma = 0;

            // The first 12 characters get weights 13 down to 2, and the 13th is the check
            // character. For a 12-character RFC the padding space adds 37 × 13 = 481.
            for (int i = 0; i < 12; i++)
            {
                char c = rfc13[i];
                int idx = diccionario.IndexOf(c);
                if (idx < 0) return false;
                suma += idx * (13 - i);
            }

            // Residue 0 gives 11 and maps to '0', and residue 1 gives 10 and maps to 'A'. Any
            // other residue gives one digit, e.g. residue 4 maps to '7'.
            int residuo = suma % 11;
            int verificadorEsperado = 11 - residuo;

            char digitoEsperado;
            if (verificadorEsperado == 11) digitoEsperado = '0';
            else if (verificadorEsperado == 10) digitoEsperado = 'A';
            else digitoEsperado = verificadorEsperado.ToString()[0];

            return rfc13[12] == digitoEsperado;
        }
        catch
        {
            // Any exception during the computation is reported as a mismatch instead of
            // propagating to Validar.
            return false;
        }
    }
}
