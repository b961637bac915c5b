/*
 * Validates and lays out the fixed 168-character rows of a DISPMAG file for the IMSS. Validar
 * collects every error for one movement, including the check of name initials against the CURP.
 * Renglon formats one movement into a detail row. Archivo groups movements that share a type and a
 * guía, then adds a closing row that carries the row count. Renglon assumes the data already
 * passed Validar, and Archivo does not call Validar itself. VencePlazo counts five business days
 * forward, using EsHabil to skip weekends and the fixed and moving holidays.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Armado y validación del magnético IMSS de afiliación y movimientos de trabajadores (DISPMAG).
/// Registro de longitud fija de 168 posiciones, una guía por archivo.
/// </summary>
public static partial class DispmagFormato
{
    /// <summary>
    /// Every detail and closing row must be exactly this many characters; Renglon throws and
    /// RenglonCierre allocates to this size.
    /// </summary>
    public const int Longitud = 168;

    /// <summary>
    /// Validar accepts a movement type only if it is one of these keys; Renglon branches on the
    /// same key strings.
    /// </summary>
    public static readonly Dictionary<string, string> Tipos = new()
    {
        ["Alta"] = "08",
        ["Modificacion"] = "07",
        ["Baja"] = "02",
    };

    /// <summary>
    /// Validar accepts a CausaBaja only if it is one of these keys, compared exactly, accents
    /// omitted.
    /// </summary>
    public static readonly Dictionary<string, string> CausasBaja = new()
    {
        ["Renuncia voluntaria"] = "02",
        ["Terminacion de obra"] = "04",
        ["Terminacion de contrato"] = "05",
        ["Fin de capacitacion inicial"] = "06",
        ["Semana reducida"] = "07",
        ["Reduccion definitiva de personal"] = "08",
        ["Defuncion"] = "09",
        ["Ausentismo"] = "10",
        ["Jubilacion y pensiones"] = "11",
        ["Clausura de empresa"] = "12",
    };

    /// <summary>
    /// Words skipped when choosing the significant initial of a surname or given name; comparison
    /// ignores case, though Tokens already upper-cases.
    /// </summary>
    static readonly HashSet<string> Particulas = new(StringComparer.OrdinalIgnoreCase)
    {
        "MARIA", "MA", "MA.", "JOSE", "J", "J.", "DEL", "DE", "LA", "LAS", "LOS", "EL", "MC",
        "DA", "DAS", "DI", "VAN", "VON", "Y",
    };

    /// <summary>Dígito verificador del NSS: Luhn sobre las 10 cifras.</summary>
    public static int DigitoNss(string diez)
    {
        var suma = 0;
        for (var i = 0; i < 10; i++)
        {
            // Even positions weigh 1 and odd positions weigh 2; a product of 10 or more is reduced
            // by 9. For "1234567890" the sum is 47, so the digit is (10-7)%10 = 3. The caller must
            // pass ten digits, which NssValido guarantees.
            var v = (diez[i] - '0') * (i % 2 == 0 ? 1 : 2);
            suma += v >= 10 ? v - 9 : v;
        }
        return (10 - suma % 10) % 10;
    }

    /// <summary>
    /// With null or non-11-digit input the regex fails first, so the slice and index on nss are
    /// never reached.
    /// </summary>
    public static bool NssValido(string nss) =>
        Regex.IsMatch(nss ?? "", @"^\d{11}$") && DigitoNss(nss[..10]) == nss[10] - '0';

    public static bool CurpValida(string curp) =>
        Regex.IsMatch(curp ?? "", @"^[A-ZÑ]{4}\d{6}[M,H][A-ZÑ]{5}[A-Z0-9]\d$");

    /// <summary>Palabras en mayúsculas, sin acentos y con la Ñ como X.</summary>
    static string[] Tokens(string s)
    {
        // Ñ becomes X before the FormD decomposition, so it survives as a letter instead of losing
        // its tilde; the later filter drops the other accent marks.
        var norm = (s ?? "").Trim().ToUpperInvariant().Replace('Ñ', 'X')
            .Normalize(System.Text.NormalizationForm.FormD);
        var sb = new StringBuilder();
        foreach (var c in norm)
            if (char.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                sb.Append(c);
        // A null separator splits on any whitespace; empty entries are removed, so every token has
        // at least one character for Inicial.
        return sb.ToString()
            .Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries);
    }

    /// <summary>
    /// Builds the set of acceptable initials. It holds the first word's initial, even if that word
    /// is a particle, plus the first non-particle word's initial, and for given names also the next
    /// non-particle. "MA. DE LA LUZ" gives {M, L}; "MARIA ELENA SOFIA" as a name gives {M, E, S};
    /// an empty string gives an empty set.
    /// </summary>
    static HashSet<char> Elegibles(string s, bool esNombre)
    {
        var toks = Tokens(s);
        var letras = new HashSet<char>();
        if (toks.Length == 0)
            return letras;
        letras.Add(Inicial(toks[0]));
        // FindIndex returns -1 when every word is a particle, leaving only the first word's
        // initial.
        var prima = Array.FindIndex(toks, t => !Particulas.Contains(t));
        if (prima >= 0)
        {
            letras.Add(Inicial(toks[prima]));
            if (esNombre)
            {
                var segunda = toks.Skip(prima + 1).FirstOrDefault(t => !Particulas.Contains(t));
                if (segunda != null)
                    letras.Add(Inicial(segunda));
            }
        }
        return letras;
    }

    /// <summary>Primera letra de la palabra; X si no es una letra de la A a la Z.</summary>
    internal static char Inicial(string p) =>
        p[0] is >= 'A' and <= 'Z' ? p[0] : 'X';

    /// <summary>
    /// Contrasta las iniciales del apellido paterno, del materno (X si no tiene) y del nombre con las
    /// letras 1, 3 y 4 de la CURP. Sin CURP completa no hay nada que contrastar y se da por cumplida.
    /// </summary>
    public static bool NombreCoincideConCurp(string paterno, string materno, string nombre, string curp)
    {
        // Null or any length other than 18 returns true, so incomplete CURPs never fail this
        // check.
        if (!(curp?.Length == 18))
            return true;
        // With only a maternal surname, it is treated as the paternal one and the maternal slot
        // then expects X.
        if (Tokens(paterno).Length == 0 && Tokens(materno).Length > 0)
        {
            paterno = materno;
            materno = null;
        }
        var ep = Elegibles(paterno, false);
        var em = Tokens(materno).Length == 0 ? new HashSet<char> { 'X' } : Elegibles(materno, false);
        var en = Elegibles(nombre, true);
        // Compares against CURP positions 0, 2 and 3, that is the first, third and fourth letters.
        return ep.Contains(curp[0]) && em.Contains(curp[2]) && en.Contains(curp[3]);
    }

    /// <summary>El mensaje para mostrar cuando la coincidencia falla.</summary>
    public static string MensajeNombreCurp(string curp) =>
        $"Según la CURP, el nombre no concuerda con los apellidos: " +
        $"1a. letra del apellido paterno, 1a. del materno y 1a. del nombre deben estar entre " +
        $"{curp[..4]} (siguiendo envíos anteriores del imss: Ruiz Tomás queda RUXT y Vega " +
        $"Sosa queda VESJ aunque María sea compuesto). Cambié algún nombre o apellido, o cambié la " +
        $"CURP: revíselos.";

    /// <summary>Mayúsculas sin acentos; deja solo letras, dígitos, espacios y . - &amp;</summary>
    public static string Texto(string s, int largo)
    {
        // Leaves only A-Z, digits, space, dot, hyphen and ampersand after removing accent marks.
        var norm = (s ?? "").Trim().ToUpperInvariant().Replace('Ñ', 'X')
            .Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder();
        foreach (var c in norm)
            if (char.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                if ((c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9') || c == ' ' || c == '.' || c == '-' || c == '&')
                    sb.Append(c);
        // Whitespace runs collapse to one space, then the result is padded or cut to exactly
        // largo. "  José  Luis " becomes "JOSE LUIS"; null gives largo spaces.
        var r = Regex.Replace(sb.ToString(), @"\s+", " ");
        return r.Length <= largo ? r.PadRight(largo) : r[..largo];
    }

    /// <summary>
    /// Zero-pads on the left without truncating: Nd(7, 3) gives "007".
    /// </summary>
    static string Nd(long n, int largo) => n.ToString("D").PadLeft(largo, '0');

    /// <summary>SBC con 2 decimales implícitos, 6 posiciones con ceros a la izquierda.</summary>
    static string Sbc(decimal sbc) => Nd((long)decimal.Round(sbc * 100, 0, MidpointRounding.AwayFromZero), 6);

    /// <summary>
    /// Invariant culture keeps the digits and calendar fixed regardless of the machine's locale.
    /// </summary>
    static string Fecha(DateTime f) => f.ToString("yyyyMMdd", CultureInfo.InvariantCulture);

    /// <summary>
    /// Returns every problem found, not just the first; an empty list means the movement may go to
    /// Renglon.
    /// </summary>
    public static List<string> Validar(MovimientoImss m)
    {
        var e = new List<string>();
        if (!Tipos.ContainsKey(m.TipoMovimiento))
            e.Add("Tipo de movimiento no admitido.");
        if (!Regex.IsMatch(m.RegistroPatronal ?? "", @"^[A-HJ-NP-Z][A-Z0-9]{9}[0-9]$"))
            e.Add("Registro patronal inválido (11 posiciones; traerlo de patrons_paga IMSS).");
        if (!NssValido(m.Nss))
            e.Add("NSS inválido (11 dígitos con dígito verificador Luhn).");
        if (string.IsNullOrWhiteSpace(m.ApellidoPaterno) && string.IsNullOrWhiteSpace(m.ApellidoMaterno))
            e.Add("Falta apellido paterno y materno.");
        if (string.IsNullOrWhiteSpace(m.Nombre))
            e.Add("Falta nombre.");
        if (!Regex.IsMatch(m.Guia ?? "", @"^[A-Z0-9]{1,5}$"))
            e.Add("Guía inválida (1 a 5 caracteres alfanuméricos).");
        if ((m.ClaveTrabajador ?? "").Length > 10)
            e.Add("Clave del trabajador hasta 10 posiciones.");
        // Accepts dates from 1997 up to one year past today's date.
        if (m.Fecha.Year < 1997 || m.Fecha > DateTime.Today.AddYears(1))
            e.Add("Fecha involucrada fuera de rango (no antes de 1997).");

        // Salary, salary type, workday and a CURP matching the pattern are required only for hires
        // and changes.
        if (m.TipoMovimiento is "Alta" or "Modificacion")
        {
            if (m.Sbc <= 0 || m.Sbc > 99000m)
                e.Add("SBC debe ser mayor a cero y no mayor a 99,000.00.");
            if (m.TipoSalario is < 0 or > 2)
                e.Add("Tipos de salario: 0=cuota fija, 1=por unidad de tiempo, 2=mixto.");
            if (m.Jornada is < 0 or > 6)
                e.Add("Tipos de jornada válidos: 0-6.");
            if (!CurpValida(m.Curp))
                e.Add("CURP inválida.");
        }
        if (m.TipoMovimiento == "Alta")
        {
            if (m.TipoTrabajador is < 1 or > 4)
                e.Add("Tipo de trabajador inválido.");
            if (!string.IsNullOrWhiteSpace(m.Umf) && !Regex.IsMatch(m.Umf, @"^\d{1,3}$"))
                e.Add("UMF inválida (número o 00).");
        }
        // A termination needs a known cause; its CURP is optional, but if present it must match
        // the pattern.
        if (m.TipoMovimiento == "Baja")
        {
            if (!CausasBaja.ContainsKey(m.CausaBaja ?? ""))
                e.Add("Causa de baja inválida.");
            if (!string.IsNullOrWhiteSpace(m.Curp) && !CurpValida(m.Curp))
                e.Add("CURP inválida.");
        }
        // Runs for every type; with a blank or short CURP it passes.
        if (!NombreCoincideConCurp(m.ApellidoPaterno, m.ApellidoMaterno, m.Nombre, m.Curp))
            e.Add(MensajeNombreCurp(m.Curp));
        return e;
    }

    /// <summary>Un renglón de detalle de 168 posiciones.</summary>
    public static string Renglon(MovimientoImss m)
    {
        // Indexing RegistroPatronal and Nss below throws on null or short values, which is why
        // Validar must pass first.
        var r = new StringBuilder(Longitud);
        r.Append(Texto(m.RegistroPatronal[..10], 10));
        r.Append(m.RegistroPatronal[10]);
        r.Append(m.Nss[..10]);
        r.Append(m.Nss[10]);
        r.Append(Texto(m.ApellidoPaterno, 27));
        r.Append(Texto(m.ApellidoMaterno, 27));
        r.Append(Texto(m.Nombre, 27));

        // The append order alone fixes the field positions; each branch must add the same total
        // width.
        if (m.TipoMovimiento == "Alta")
        {
            r.Append(Sbc(m.Sbc));
            r.Append("      ");
            r.Append(m.TipoTrabajador.ToString(CultureInfo.InvariantCulture));
            r.Append(m.TipoSalario.ToString(CultureInfo.InvariantCulture));
            r.Append(m.Jornada.ToString(CultureInfo.InvariantCulture));
            r.Append(Fecha(m.Fecha));
            // Validar allows one to three digits here, so Parse succeeds and Nd pads to three;
            // blank becomes "000".
            r.Append(string.IsNullOrWhiteSpace(m.Umf) ? "000" : Nd(long.Parse(m.Umf, CultureInfo.InvariantCulture), 3));
            r.Append("00");
            r.Append(Tipos[m.TipoMovimiento]);
            r.Append(m.Guia.PadLeft(5, '0'));
            r.Append(Texto(m.ClaveTrabajador, 10));
            r.Append(' ');
            r.Append(Texto(m.Curp, 18));
        }
        else if (m.TipoMovimiento == "Modificacion")
        {
            r.Append(Sbc(m.Sbc));
            r.Append("      ");
            r.Append("0");
            r.Append(m.TipoSalario.ToString(CultureInfo.InvariantCulture));
            r.Append(m.Jornada.ToString(CultureInfo.InvariantCulture));
            r.Append(Fecha(m.Fecha));
            r.Append("00");
            r.Append("000");
            r.Append(Tipos[m.TipoMovimiento]);
            r.Append(m.Guia.PadLeft(5, '0'));
            r.Append(Texto(m.ClaveTrabajador, 10));
            r.Append(' ');
            r.Append(Texto(m.Curp, 18));
        }
        else if (m.TipoMovimiento == "Baja")
        {
            // Fifteen blanks fill the width that Alta and Modificacion use for salary, six spaces
            // and three one-digit type codes.
            r.Append(new string(' ', 15));
            r.Append(Fecha(m.Fecha));
            r.Append("00");
            r.Append("00");
            r.Append(Tipos[m.TipoMovimiento]);
            r.Append(m.Guia.PadLeft(5, '0'));
            r.Append(Texto(m.ClaveTrabajador, 10));
            r.Append(CausasBaja[m.CausaBaja]);
            r.Append(Texto(m.Curp, 18));
        }
        else
            throw new ArgumentException("Tipo de movimiento desconocido.");
        // Every row ends in '9'; the length check then catches any branch whose fields add to
        // other than 168.
        r.Append('9');
        if (r.Length != Longitud)
            throw new InvalidOperationException($"Renglón de {r.Length} posiciones, debe ser {Longitud}.");
        return r.ToString();
    }

    /// <summary>Renglón de cierre: número de movimientos y guía.</summary>
    public static string RenglonCierre(int movimientos, string guia)
    {
        // The closing row is all spaces except asterisks at 0-12, the count at 56-61, the guía at
        // 133-137 and '9' at 167.
        var c = new char[Longitud];
        Array.Fill(c, ' ');
        for (var i = 0; i < 13; i++)
            c[i] = '*';
        Nd(movimientos, 6).CopyTo(0, c, 56, 6);
        (guia ?? "").PadLeft(5, '0')[..5].CopyTo(0, c, 133, 5);
        c[167] = '9';
        return new string(c);
    }

    public static string Archivo(IEnumerable<MovimientoImss> movs)
    {
        // The input is enumerated once, so the checks and row building all see the same items.
        var lista = movs.ToList();
        if (lista.Count == 0)
            throw new ArgumentException("Una guía no puede llevar cero movimientos: en su lugar reimprima la última guía entregada.");
        if (lista.Select(x => x.TipoMovimiento).Distinct().Count() > 1)
            throw new ArgumentException("Una guía puede traer un solo tipo de movimiento (alta, modificación o baja); arme una guía por tipo.");
        if (lista.Select(x => x.Guia).Distinct().Count() > 1)
            throw new ArgumentException("Todos los movimientos de una guía deben compartir la misma guía.");

        // Rows are joined with CRLF, and a final CRLF follows the closing row; the count and the
        // guía come from the list just checked.
        return string.Join("\r\n", lista.Select(Renglon).Append(RenglonCierre(lista.Count, lista[0].Guia))) + "\r\n";
    }

    /// <summary>Fecha + 5 días hábiles (sin sábados, domingos ni días feriados oficiales).</summary>
    public static DateTime VencePlazo(DateTime fecha)
    {
        // The time of day is dropped, and counting starts the next day, so the starting day never
        // counts even if it is a business day.
        var d = fecha.Date;
        for (var dias = 0; dias < 5;)
        {
            // From a Friday with no holidays, Saturday and Sunday are skipped and the fifth
            // business day is the next Friday; a Saturday start ends on the following Friday.
            d = d.AddDays(1);
            if (EsHabil(d))
                dias++;
        }
        return d;
    }

    /// <summary>
    /// Rejects weekends, fixed month-day holidays, and a Monday in a given week of February, March
    /// or November. (Day-1)/7+1 is the ordinal of that weekday in its month, so day 15 gives 3, the
    /// third Monday. The October 1 rule applies only in years that differ from 2024 by a multiple
    /// of six.
    /// </summary>
    public static bool EsHabil(DateTime d) =>
        d.DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday)
        && !(d.Month == 1 && d.Day == 1)
        && !(d.Month == 2 && d.DayOfWeek == DayOfWeek.Monday && ((d.Day - 1) / 7 + 1) == 1)
        && !(d.Month == 3 && d.DayOfWeek == DayOfWeek.Monday && ((d.Day - 1) / 7 + 1) == 3)
        && !(d.Month == 5 && d.Day == 1)
        && !(d.Month == 9 && d.Day == 16)
        && !(d.Month == 11 && d.DayOfWeek == DayOfWeek.Monday && ((d.Day - 1) / 7 + 1) == 3)
        && !(d.Month == 10 && d.Day == 1 && (d.Year - 2024) % 6 == 0)
        && !(d.Month == 12 && d.Day == 25);
}
