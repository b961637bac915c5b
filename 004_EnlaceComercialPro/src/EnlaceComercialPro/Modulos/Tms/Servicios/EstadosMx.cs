// Normaliza la región (estado MX) a la CLAVE INEGI de 2 dígitos ("01"…"32", el 12 = Guerrero).
// El formulario manda el nombre del estado; aquí se convierte. Tolera entrada ya-clave.

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Nombre/abreviado de estado MX → clave INEGI 2 dígitos.</summary>
public static class EstadosMx
{
    // Índice = clave INEGI (1–32); "Distrito Federal" retoma el 09.
    private static readonly string[] Codigos =
    {
        "", "01","02","03","04","05","06","07","08","09","10","11","12","13","14","15","16",
        "17","18","19","20","21","22","23","24","25","26","27","28","29","30","31","32",
    };

    // Alias (sin tildes) → clave INEGI.
    private static readonly Dictionary<string, string> Alias = new()
    {
        ["AGUASCALIENTES"]="01",
        ["BAJA CALIFORNIA"]="02",
        ["BAJA CALIFORNIA SUR"]="03",
        ["CAMPECHE"]="04",
        ["COAHUILA"]="05", ["COAH"]="05",
        ["COLIMA"]="06",
        ["CHIAPAS"]="07",
        ["CHIHUAHUA"]="08",
        ["DISTRITO FEDERAL"]="09", ["CIUDAD DE MEXICO"]="09", ["CDMX"]="09",
        ["DURANGO"]="10",
        ["GUANAJUATO"]="11",
        ["GUERRERO"]="12",
        ["HIDALGO"]="13",
        ["JALISCO"]="14",
        ["ESTADO DE MEXICO"]="15", ["EDO MEX"]="15", ["MEXICO"]="15", ["MEX"]="15",
        ["MICHOACAN"]="16", ["MICH"]="16",
        ["MORELOS"]="17",
        ["NAYARIT"]="18",
        ["NUEVO LEON"]="19",
        ["OAXACA"]="20",
        ["PUEBLA"]="21",
        ["QUERETARO"]="22",
        ["QUINTANA ROO"]="23",
        ["SAN LUIS POTOSI"]="24",
        ["SINALOA"]="25",
        ["SONORA"]="26",
        ["TABASCO"]="27",
        ["TAMAULIPAS"]="28",
        ["TLAXCALA"]="29",
        ["VERACRUZ"]="30", ["VERACRUZ DE IGNACIO DE LA LLAVE"]="30",
        ["YUCATAN"]="31",
        ["ZACATECAS"]="32",
    };

    /// <summary>
    /// Holds the 32 two-digit keys, skipping the empty slot 0, and compares without regard to case.
    /// </summary>
    private static readonly HashSet<string> Canonicos =
        new(Codigos.Where(c => c.Length > 0), StringComparer.OrdinalIgnoreCase);

    /// <summary>Ya es clave INEGI → devuelve tal cual; si es nombre/abreviado → convierte. "" si no se reconoce.</summary>
    public static string Codigo(string? estado)
    {
        // Null and whitespace-only input both end up empty here and return "" at once.
        string v = (estado ?? "").Trim();
        if (v.Length == 0) return "";

        // Ya es clave INEGI en número ("9", "09", …) → a 2 dígitos.
        if (int.TryParse(v, out var n))
            return n >= 1 && n < Codigos.Length ? Codigos[n] : "";

        // Text reaches this point only if it did not parse as an integer. Numbers parse above and
        // return their key only when they fall in 1–32, so "9" gives "09" while 0 or 40 gives "".
        string up = v.ToUpperInvariant();
        // Only text equal to one of the two-digit keys can match here.
        if (Canonicos.Contains(up)) return up;

        // Upper-cased text starting with MEX, other than MEX or MEXICO alone, returns "09" before
        // the alias table is consulted, so such input never reaches that table.
        if (up.StartsWith("MEX", StringComparison.Ordinal) && up != "MEX" && up != "MEXICO") return "09"; // "Mexico DF"

        // FormD splits each accented letter into a base letter plus a combining mark. Dropping
        // marks and any remaining non-ASCII character turns "MICHOACÁN" into "MICHOACAN".
        var sb = new System.Text.StringBuilder();                         // quita tildes/diéresis
        foreach (var ch in up.Normalize(System.Text.NormalizationForm.FormD))
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) != System.Globalization.UnicodeCategory.NonSpacingMark
                && char.IsAscii(ch))
                sb.Append(ch);
        // The alias match is exact after stripping, so punctuation or extra spaces, as in "EDO.
        // MEX", are not matched and return "".
        return Alias.TryGetValue(sb.ToString(), out var canon) ? canon : "";
    }
}
