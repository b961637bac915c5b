/*
 * Validates a CURP step by step and returns the first failing rule as a message, or null when
 * every rule passes. Format is checked first, so the later fixed-position reads (birth date at 4
 * to 9, century marker at 16, state at 11 and 12, check digit at 17) always see 18 characters of
 * the expected kinds.
 */
using System.Text.RegularExpressions;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>Validacion del formato, la fecha de nacimiento, la entidad y el
/// digito verificador de la CURP.</summary>
public static class CurpReglas
{
    /// <summary>
    /// Four letters with a vowel or X second, six digits, H or M, five letters, one letter or
    /// digit, and a final digit; Ñ is rejected here even though Alfabeto contains it.
    /// </summary>
    private static readonly Regex FormatoCurp = new(
        @"^[A-Z][AEIOUX][A-Z]{2}\d{6}[HM][A-Z]{5}[A-Z0-9]\d$", RegexOptions.Compiled);

    /// <summary>Caracteres validos del alfabeto de la CURP.</summary>
    private const string Alfabeto = "0123456789ABCDEFGHIJKLMNÑOPQRSTUVWXYZ";

    /// <summary>Entidades federativas de nacimiento del RENAPO.</summary>
    private const string Entidades = "AS BC BS CC CL CM CS CH DF DG GT GR HG JC MC MN MS NT NL OC PL QT QR SP SL SR TC TS TL VZ YN ZS NE";

    /// <summary>Mensaje de error de la CURP nueva, o null si es una CURP valida.</summary>
    public static string? Error(string? curp, DateTime? hoy = null)
    {
        if (string.IsNullOrWhiteSpace(curp))
        {
            return "La CURP nueva es obligatoria.";
        }

        if (!FormatoCurp.IsMatch(curp))
        {
            return "La CURP no tiene el formato correcto.";
        }

        if (FechaNacimiento(curp) is not DateTime nacimiento)
        {
            return "La fecha de nacimiento de la CURP no es válida.";
        }

        if (nacimiento >= (hoy ?? DateTime.Today))
        {
            return "La fecha de nacimiento de la CURP no puede ser mayor o igual a hoy.";
        }

        // Substring search on the spaced list; the format already guarantees two letters, so a
        // match cannot straddle a space.
        if (!Entidades.Contains(curp.Substring(11, 2), StringComparison.Ordinal))
        {
            return "La Entidad de Nacimiento en la CURP no es válida.";
        }

        // Compares against the numeric value of the last character, which the format forces to be
        // a digit.
        if (DigitoVerificador(curp) != curp[17] - '0')
        {
            return "El dígito verificador de la CURP no es válido.";
        }

        return null;
    }

    /// <summary>Mensaje de error al guardar la corrección de una CURP: sólo valida
    /// la nueva cuando viene y es distinta a la anterior.</summary>
    public static string? ErrorAlGuardar(string? nueva, string? anterior)
    {
        // Null means no change was requested; an empty string still reaches Error unless it equals
        // the previous value.
        if (nueva == null)
        {
            return null;
        }

        if (string.Equals(nueva, anterior, StringComparison.Ordinal))
        {
            return null;
        }

        return Error(nueva);
    }

    /// <summary>Digito verificador RENAPO de los primeros 17 caracteres, o -1 si la
    /// CURP trae algún carácter fuera del alfabeto.</summary>
    public static int DigitoVerificador(string curp)
    {
        int suma = 0;

        for (int i = 0; i < 17; i++)
        {
            // The position in Alfabeto is the character value: digits 0 to 9, A = 10, N = 23, Ñ =
            // 24.
            int valor = Alfabeto.IndexOf(curp[i]);

            if (valor < 0)
            {
                return -1;
            }

            // Weights fall from 18 on the first character to 2 on the 17th.
            suma += valor * (18 - i);
        }

        // Example: a sum of 123 gives (10 - 3) % 10 = 7; a sum ending in 0 gives 0.
        return (10 - (suma % 10)) % 10;
    }

    /// <summary>Fecha de nacimiento de la CURP (AAMMDD); el siglo sale del
    /// carácter 17: dígito antes del 2000, letra desde el 2000.</summary>
    public static DateTime? FechaNacimiento(string curp)
    {
        // A digit at position 16 means the 1900s and a letter the 2000s; 85 with a digit gives
        // 1985.
        bool anterior2000 = char.IsDigit(curp[16]);
        int anio = (anterior2000 ? 1900 : 2000) + int.Parse(curp.Substring(4, 2));

        // TryParseExact rejects impossible days such as month 13, which Error reports as an
        // invalid birth date.
        return DateTime.TryParseExact(
            $"{anio}{curp.Substring(6, 4)}",
            "yyyyMMdd",
            System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None,
            out DateTime d) ? d : null;
    }
}
