/*
 * Produces fixed-width, uppercase text records for new workers, their affiliation details and
 * salary movements, and joins them into an import file. Each record method concatenates fields
 * formatted by the private helpers: Alfa for text, Numerico and Monto7 for zero-padded numbers,
 * and Fecha for dates. Each method throws InvalidOperationException when the finished record is
 * not the exact expected width, so no malformed record is returned. Birth date, sex and state come
 * from DatosCurp, which reads the personal ID code. The helpers keep no state between calls.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class SuaImportFormato
{
    /// <summary>
    /// Maps the two-letter state code at positions 12–13 of the ID code to a pair; DatosCurp
    /// returns Item1 as the state and Item2 as the nation.
    /// </summary>
    readonly static Dictionary<string, (string, string)> Estados = new()
    {
        ["AS"] = ("01", "AGS"), ["BC"] = ("02", "BCN"), ["BS"] = ("03", "BCS"),
        ["CC"] = ("04", "CAM"), ["CS"] = ("07", "CPS"), ["CH"] = ("08", "CHI"),
        ["CL"] = ("05", "COA"), ["CM"] = ("06", "COL"), ["DF"] = ("09", "DIF"),
        ["DG"] = ("10", "DGO"), ["GT"] = ("11", "GTO"), ["GR"] = ("12", "GRO"),
        ["HG"] = ("13", "HGO"), ["JC"] = ("14", "JAL"), ["MC"] = ("15", "MCH"), ["MN"] = ("16", "MIC"),
        ["MS"] = ("17", "MOR"), ["NT"] = ("18", "NAY"), ["NL"] = ("19", "NLE"),
        ["OC"] = ("20", "OAX"), ["PL"] = ("21", "PUE"), ["QT"] = ("22", "QRO"),
        ["QR"] = ("23", "QTR"), ["SP"] = ("24", "SLP"), ["SL"] = ("25", "SIN"),
        ["SR"] = ("26", "SON"), ["TC"] = ("27", "TAB"), ["TS"] = ("28", "TAM"),
        ["TL"] = ("29", "TLX"), ["VZ"] = ("30", "VER"), ["YN"] = ("31", "YUC"),
        ["ZS"] = ("32", "ZAC"), ["NE"] = ("33", "Nacido en el extranjero"),
    };

    static string Numerico(long n, int largo) => n.ToString(CultureInfo.InvariantCulture).PadLeft(largo, '0');
    /// <summary>
    /// Stores cents with midpoint rounding away from zero, so 345.675 becomes 34568 and then
    /// "0034568". Eight or more digits are not cut off, so the record-length check then throws.
    /// </summary>
    static string Monto7(decimal sdi) => Numerico((long)decimal.Round((sdi * 100m), MidpointRounding.AwayFromZero), 7);
    static string Fecha(DateTime f) => f.ToString("ddMMyyyy", CultureInfo.InvariantCulture);

    static string Alfa(string? s, int largo)
    {
        // FormD splits accented letters into a base letter plus a combining mark. The loop drops
        // the mark, so "José" becomes "JOSE".
        var limpio = (s ?? "").ToUpperInvariant().Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder();
        foreach (var ch in limpio)
        {
            var cat = char.GetUnicodeCategory(ch);
            if (cat == System.Globalization.UnicodeCategory.NonSpacingMark) continue;
            if (ch is (>= 'A' and <= 'Z') or (>= '0' and <= '9') or '.' or '-' or ' ' or '´' or 'Ñ') sb.Append(ch);
        }
        var valor = sb.ToString().Trim();
        // Text that is too long is cut to the width, and shorter text is padded with spaces on the
        // right.
        return valor.Length > largo ? valor[..largo] : valor.PadRight(largo);
    }

    public static string NombreSua(string paterno, string materno, string nombre)
    {
        var p = Alfa(paterno, 50).Trim();
        var m = Alfa(materno, 50).Trim();
        var n = Alfa(nombre, 50).Trim();

        // When the paternal surname is empty, it is left out rather than leaving a leading space.
        var completo = p.Length > 0 ? $"{p} {m} {n}" : $"{m} {n}";
        return completo.Length <= 50 ? completo.PadRight(50) : completo[..50];
    }

    public static (DateTime? finicio, string sexo, string estado, string nacion) DatosCurp(string curp)
    {
        curp = (curp ?? "").Trim().ToUpperInvariant();
        // Any length other than 18 gives no date, sex "X" and the fallback state code of "DF".
        if (curp.Length != 18)
            return (null, "X", Estados["DF"].Item1, "");

        DateTime? finicio = null;
        if (int.TryParse(curp.Substring(4, 2), out int anio) &&
            int.TryParse(curp.Substring(6, 2), out int mes) &&
            int.TryParse(curp.Substring(8, 2), out int dia))
        {
            // A letter at position 17 puts the birth year in the 2000s; otherwise 1900 is added,
            // so "85" becomes 1985.
            int anioCompleto = (char.IsLetter(curp[16]) ? 2000 : 1900) + anio;
            // An impossible date such as month 13 makes the constructor throw, and the date stays
            // null.
            try { finicio = new DateTime(anioCompleto, mes, dia); } catch { finicio = null; }
        }

        var sexo = curp[10] == 'H' ? "M" : curp[10] == 'M' ? "F" : "X";
        if (!Estados.TryGetValue(curp.Substring(11, 2), out var est))
            return (finicio, sexo, Estados["DF"].Item1, "");

        return (finicio, sexo, est.Item1, est.Item2);
    }

    public static string RenglonTrabajador(SuaTrabajadorNuevo t)
    {
        var sb = new StringBuilder(168);
        sb.Append(Alfa(t.RegistroPatronal, 11));
        // long.Parse throws on an empty or non-numeric NSS, so one bad worker stops the whole
        // record.
        sb.Append(Numerico(long.Parse(t.Nss, CultureInfo.InvariantCulture), 11));
        sb.Append(Alfa(t.Rfc, 13));
        sb.Append(Alfa(t.Curp, 18));
        sb.Append(NombreSua(t.ApellidoPaterno, t.ApellidoMaterno, t.Nombre));
        // TipoTrabajador and Jornada must each print as a single digit, or the 168-character check
        // fails.
        sb.Append(t.TipoTrabajador.ToString(CultureInfo.InvariantCulture));
        sb.Append(t.Jornada.ToString(CultureInfo.InvariantCulture));
        sb.Append(Fecha(t.FechaAlta));
        sb.Append(Monto7(t.Sdi));
        sb.Append(Alfa(t.ClaveUbicacion, 17));
        sb.Append(new string(' ', 10));
        sb.Append(new string('0', 17));
        sb.Append('0');
        // Repeats the first three characters of the employer registration, padded with spaces when
        // it is shorter.
        sb.Append(Alfa(t.RegistroPatronal.Length >= 3 ? t.RegistroPatronal[..3] : "", 3));

        if (sb.Length != 168)
            throw new InvalidOperationException($"Renglón de trabajador: {sb.Length} caracteres (longitud inválida).");
        return sb.ToString();
    }

    public static string RenglonAfiliatorio(SuaTrabajadorNuevo t)
    {
        var (finicio, sexo, estado, nacion) = DatosCurp(t.Curp);
        var sb = new StringBuilder(197);
        sb.Append(Alfa(t.RegistroPatronal, 11));
        sb.Append(Numerico(long.Parse(t.Nss, CultureInfo.InvariantCulture), 11));
        // Only exactly five digits are kept; any other value is written as "00000".
        sb.Append(Regex.IsMatch(t.CodigoPostal ?? "", @"^\d{5}$") ? t.CodigoPostal : "00000");
        sb.Append(finicio.HasValue ? Fecha(finicio.Value) : "00000000");
        sb.Append(Alfa(nacion, 29));
        sb.Append(estado);
        sb.Append(string.IsNullOrWhiteSpace(t.Umf) ? "00000" : Numerico(long.Parse(t.Umf, CultureInfo.InvariantCulture), 3));
        sb.Append(Alfa(t.Ocupacion, 15));
        sb.Append(sexo);
        sb.Append(t.TipoSalario.ToString(CultureInfo.InvariantCulture));
        sb.Append(' ');
        // Width depends on the UMF field, whose length varies with the input.
        if (sb.Length != 197)
            throw new InvalidOperationException($"Renglón afiliatorio: {sb.Length} caracteres (longitud inválida).");
        return sb.ToString();
    }

    public static string RenglonMovimiento(string registroPatronal, string nss, string tipo, DateTime fecha, decimal sdi)
    {
        // Only these three codes are accepted, and type 02 writes zeros in place of the salary.
        if (tipo != "02" && tipo != "07" && tipo != "08")
            throw new ArgumentException("Tipo de movimiento SUA inválido (02/07/08).");

        var det =
            Alfa(registroPatronal, 11) +
            Numerico(long.Parse(nss, CultureInfo.InvariantCulture), 11) +
            tipo +
            Fecha(fecha) +
            new string(' ', 8) +
            "1" +
            (tipo == "02" ? "0000000" : Monto7(sdi));

        // Width is 11+11+2+8+8+1+7 = 48.
        if (det.Length != 48)
            throw new InvalidOperationException($"Renglón de movimiento: {det.Length} caracteres (longitud inválida).");
        return det;
    }

    /// <summary>
    /// The separator is also appended after the last record.
    /// </summary>
    public static string Archivo(IEnumerable<string> renglones) => string.Join(Siger6Detalle.CrLf, renglones) + Siger6Detalle.CrLf;
}
