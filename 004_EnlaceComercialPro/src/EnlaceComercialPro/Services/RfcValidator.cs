/*
 * Normalizes a typed RFC and checks it in stages, stopping at the first failure with a Spanish
 * message in a ResultadoValidacion. The two generic codes return early as valid. Otherwise the
 * code checks length, then the regex shape, then the month and day ranges. It then sets the
 * taxpayer type from the length and finally compares the check character computed by
 * ValidarHomoclave. EsValido stays false on every early return.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

public static class RfcValidator
{
    // Personas Físicas: 4 letras + 6 dígitos (AAMMDD) + 3 homoclave = 13
    // Personas Morales: 3 letras + 6 dígitos + 3 homoclave = 12
    private static readonly Regex PatronRfc = new(
        @"^([A-Z&Ñ]{3,4})(\d{2})(\d{2})(\d{2})([A-Z\d]{3})$",
        RegexOptions.Compiled);

    // RFCs genéricos permitidos (sin validación de fecha)
    private static readonly string[] RfcGenericos = [
        "XEXX010101000", // extranjeros sin RFC
        "XAXX010101000", // público en general
    ];

    public class ResultadoValidacion
    {
        public bool EsValido { get; set; }
        public string? Mensaje { get; set; }
        public string? TipoPersona { get; set; }
        public bool EsGenerico { get; set; }
        public string? Rfc { get; set; }
    }

    public static ResultadoValidacion ValidarEstructura(string rfc) => Validar(rfc);

    public static ResultadoValidacion Validar(string rfc)
    {
        var resultado = new ResultadoValidacion();

        if (string.IsNullOrWhiteSpace(rfc))
        {
            resultado.Mensaje = "El RFC está vacío.";
            return resultado;
        }

        // Limpieza: mayúsculas, sin espacios, sin guiones
        var rfcLimpio = rfc.Trim().ToUpperInvariant().Replace("-", "").Replace(" ", "");
        // Set before any check, so rejected results still carry the cleaned value.
        resultado.Rfc = rfcLimpio;

        // RFCs genéricos siempre válidos
        foreach (var generico in RfcGenericos)
        {
            // The exact match runs after cleaning, so an input like "xaxx-010101-000" is accepted
            // here before any length or date check.
            if (rfcLimpio == generico)
            {
                resultado.EsValido = true;
                resultado.EsGenerico = true;
                resultado.TipoPersona = "Genérico";
                resultado.Mensaje = "RFC genérico válido (público en general o extranjeros).";
                return resultado;
            }
        }

        // Longitud
        if (rfcLimpio.Length != 12 && rfcLimpio.Length != 13)
        {
            resultado.Mensaje = $"El RFC debe tener 12 (moral) o 13 (física) caracteres. Tiene {rfcLimpio.Length}.";
            return resultado;
        }

        // Patrón general
        var match = PatronRfc.Match(rfcLimpio);
        if (!match.Success)
        {
            resultado.Mensaje = "El formato del RFC no es válido. Verifique el RFC con el contribuyente.";
            return resultado;
        }

        // Fecha en el RFC
        _ = match.Groups[2].Value; // AA
        var fechaMes = match.Groups[3].Value;
        var fechaDia = match.Groups[4].Value;

        // int.Parse cannot throw here because each group matched exactly two digits; the year
        // group is never range-checked.
        var mes = int.Parse(fechaMes);
        var dia = int.Parse(fechaDia);

        if (mes < 1 || mes > 12)
        {
            resultado.Mensaje = $"Fecha inválida en el RFC: mes {fechaMes} fuera de rango (01-12).";
            return resultado;
        }
        if (dia < 1 || dia > 31)
        {
            resultado.Mensaje = $"Fecha inválida en el RFC: día {fechaDia} fuera de rango (01-31).";
            return resultado;
        }

        // Assigned before the check-character test, so TipoPersona is filled even when that test
        // fails.
        resultado.TipoPersona = rfcLimpio.Length == 13 ? "Persona Física" : "Persona Moral";

        // Validación de dígito verificador (suma de pesos)
        if (!ValidarHomoclave(rfcLimpio))
        {
            resultado.Mensaje = "La homoclave del RFC no coincide. Puede ser una RFC mal capturado.";
            return resultado;
        }

        resultado.EsValido = true;
        resultado.Mensaje = $"RFC válido — {(resultado.TipoPersona == "Persona Moral" ? "persona moral" : "persona física")}.";
        return resultado;
    }

    /// <summary>
    /// Valida el dígito verificador (homoclave) del RFC.
    /// </summary>
    private static bool ValidarHomoclave(string rfc)
    {
        try
        {
            // Prefixing a 12-character code with a space aligns both lengths to 13, so weights 13
            // down to 2 always apply to positions 0-11 and position 12 holds the check character.
            var rfcCompleto = rfc.Length == 12 ? " " + rfc : rfc;
            var tabla = "0123456789ABCDEFGHIJKLMN&OPQRSTUVWXYZ Ñ";
            var suma = 0;
            for (var i = 0; i < 12; i++)
            {
                var c = rfcCompleto[i];
                var posicion = tabla.IndexOf(c);
                // Any character not in tabla makes the check fail; the space maps to position 37.
                if (posicion < 0) return false;
                suma += posicion * (13 - i);
            }
            // If suma % 11 is 0, digito is 11 and maps to '0'; if it is 1, digito is 10 and maps
            // to 'A'; if it is 3, digito is 8 and maps to '8'.
            var digito = 11 - (suma % 11);
            var verificador = digito == 11 ? '0' : digito == 10 ? 'A' : digito.ToString()[0];
            return rfcCompleto[12] == verificador;
        }
        catch
        {
            // Any exception counts as a mismatch instead of propagating to Validar.
            return false;
        }
    }
}
