/*
 * Defines the shapes for comparing one issued statement (EmisionImss) with SUA statements
 * (CedulaSua), each holding worker rows in two sections, Ema and Eba, plus the DTOs that report
 * section totals, per-field differences and workers present on only one side. The worker classes
 * expose Campos() as ordered label/value pairs so their amounts can be walked by label. SuaTexto
 * normalizes text, names and social-security numbers, and parses money, returning NaN for blank or
 * dash-only cells.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

// ============================================================
// MODELOS
// ============================================================
public class TrabajadorEma
{
    public string Nss = "", Nombre = "";
    public double Dias, Sdi, Cf, Exc, Pd, Gmp, Rt, Iv, Gps, Total;
    /// <summary>
    /// Returns label/value pairs in a fixed order ending with Total; Sdi, Nss and Nombre are not
    /// among them.
    /// </summary>
    public (string Campo, double Valor)[] Campos() => new[]{
      ("Días",Dias),("C.F.",Cf),("Exc.Pat.",Exc),("Prestac.Dinero",Pd),
      ("G.M.Pensionado",Gmp),("Riesgo Trabajo",Rt),("Invalidez y Vida",Iv),("GuarderíaPrest.Soc.",Gps),
      ("Total",Total)};
}
public class TrabajadorEba
{
    public string Nss = "", Nombre = "";
    public double Dias, Sdi, Retiro, CyvPat, CyvObr, SubtotalRcv, AportPat, Amortizacion, Total;
    public string Credito = "", TipoDesc = "", ValorDesc = "";
    /// <summary>
    /// Same pattern as the Ema rows; Sdi and the string fields Credito, TipoDesc and ValorDesc are
    /// left out of the pairs.
    /// </summary>
    public (string, double)[] Campos() => new[]{
      ("Días",Dias),("Retiro",Retiro),("CyV.Pat.",CyvPat),("CyV.Obr.",CyvObr),
            ("Subtotal RCV",SubtotalRcv),("Aport.Pat.",AportPat),("Amortización",Amortizacion),("Total",Total)};
}
public class EmisionImss
{
    public string Archivo = "", RegistroPatronal = "", PeriodoMensual = "";
    public Dictionary<string, TrabajadorEma> Ema = new();
    public Dictionary<string, TrabajadorEba> Eba = new();
}
public class CedulaSua
{
    public string Archivo = "", Tipo = "", Periodo = "", Registro = "";
    public Dictionary<string, TrabajadorEma> Ema = new();
    public Dictionary<string, TrabajadorEba> Eba = new();
    /// <summary>
    /// Stays null unless set, so a missing printed total can be told apart from a zero one.
    /// </summary>
    public double? TotalImpreso;
    public bool ExtraidaPorIa;
    public List<string> NssInconsistentes = new();
}
public class DiferenciaDto
{
    public string Nss { get; set; } = "";
    public string Nombre { get; set; } = "";
    public string Campo { get; set; } = "";
    public double Emision { get; set; }
    public double Sua { get; set; }
    public double Delta { get; set; }
    public string Nivel { get; set; } = "";
    public string Diagnostico { get; set; } = "";
}
public class TrabajadorSueltoDto
{
    public string Nss { get; set; } = "";
    public string Nombre { get; set; } = "";
    public double Dias { get; set; }
    public double Total { get; set; }
}
public class SeccionDto
{
    public string Tipo { get; set; } = "";
    public string Titulo { get; set; } = "";
    public string Archivo { get; set; } = "";
    public double TotalEmision { get; set; }
    public double TotalSua { get; set; }
    public double Delta { get; set; }
    public int TrabajadoresOk { get; set; }
    public int ConDiferencias { get; set; }
    public List<DiferenciaDto> Difs { get; set; } = new();
    public List<TrabajadorSueltoDto> SoloEmision { get; set; } = new();
    public List<TrabajadorSueltoDto> SoloSua { get; set; } = new();
}
public class ValidacionSuaResultado
{
    public bool Ok { get; set; }
    public string? Error { get; set; }
    public string Periodo { get; set; } = "";
    public string Registro { get; set; } = "";
    public string ArchivoEmision { get; set; } = "";
    public List<string> ArchivosSua { get; set; } = new();
    public List<string> Advertencias { get; set; } = new();
    public List<SeccionDto> Secciones { get; set; } = new();
    public bool HayDiferencias { get; set; }
}

// ============================================================
// UTILIDADES
// ============================================================
public static class SuaTexto
{
    public static string NormTxt(object? v)
    {
        if (v is null) return "";
        // FormD splits accented letters into a base letter plus a combining mark, and the loop
        // below drops the marks, so "Días" ends as "dias" after lowercasing.
        var norm = (v.ToString() ?? "").Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder(norm.Length);
        foreach (var c in norm)
            if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark) sb.Append(c);
        // Runs of whitespace collapse to one space before trimming, so "  Riesgo   Trabajo " gives
        // "riesgo trabajo".
        return Regex.Replace(sb.ToString(), @"\s+", " ").Trim().ToLowerInvariant();
    }
    /// <summary>
    /// Null gives an empty string; lowercase ñ becomes uppercase and the result is trimmed.
    /// </summary>
    public static string NormNombre(string s) => (s ?? "").Replace("Ñ", "Ñ").Replace("ñ", "Ñ").Trim();
    public static string NormNss(object? v)
    {
        // Every non-digit is stripped first, so "12-345" becomes "12345" and then "00000012345";
        // more than 11 digits are kept whole because PadLeft never truncates.
        var s = Regex.Replace(v?.ToString() ?? "", @"\D", "");
        // Lleva el NSS a 11 dígitos extendiendo con ceros a la izquierda.
        return s.Length == 0 ? "" : s.PadLeft(11, '0');
    }
    public static double ParseMoney(object? v)
    {
        // NaN rather than zero marks a missing amount, so an empty cell stays distinct from a real
        // 0.
        if (v is null) return double.NaN;
        if (v is double d) return double.IsNaN(d) ? double.NaN : d;
        if (v is decimal m) return (double)m;
        if (v is int i) return i;
        var s = v.ToString()?.Trim() ?? "";
        // Blank text, or text made only of hyphens, en dashes or em dashes, counts as no value.
        if (s.Length == 0 || Regex.IsMatch(s, "^[-–—]+$")) return double.NaN;
        s = s.Replace("$", "").Replace("%", "");
        // Invariant culture reads the comma as the thousands separator and the dot as the decimal
        // point: "$1,234.50" loses the dollar sign and parses to 1234.5; text that still fails to
        // parse gives NaN.
        return double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var x)
            ? x : double.NaN;
    }
    /// <summary>Paterno, materno y nombre(s) de un nombre completo, con a lo más <paramref name="maxTokens"/> palabras.</summary>
    public static (string Paterno, string Materno, string Nombre) SplitApellidosNombre(string completo, int maxTokens)
    {
        var t = (completo ?? "").Split(' ', StringSplitOptions.RemoveEmptyEntries).Take(maxTokens).ToArray();
        return t.Length switch
        {
            0 => ("", "", ""),
            1 => ("", "", t[0]),
            2 => (t[0], "", t[1]),
            _ => (t[0], t[1], string.Join(' ', t.Skip(2))),
        };
    }
}
