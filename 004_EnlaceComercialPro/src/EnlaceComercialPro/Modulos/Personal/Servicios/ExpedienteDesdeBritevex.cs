/*
 * Turns one payroll employee (EmpleadoNominaCpq) into two shapes without touching storage. Fila
 * returns an anonymous object with one property per personnel-file column, and Foto returns a
 * FotoEmpleadoCpq snapshot. Both pass raw values through the same stateless public normalisers,
 * which turn empty or malformed input into null instead of throwing, so the two outputs agree on
 * identifiers and name.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Construye la fila del expediente (<c>BenefEmpleados</c>) a partir del empleado de BriteVex Nóminas
/// y la foto que se conserva del trabajador. No escribe nada ni habla con la base de datos.
/// </summary>
public static partial class ExpedienteDesdeBritevex
{
    /// <summary>Texto recortado y truncado a <paramref name="max"/> caracteres; vacío devuelve null.</summary>
    public static string T(string? s, int max)
    {
        // Null and whitespace-only input both become null; otherwise the trimmed text is cut to
        // max characters. For example, T("  Juárez  ", 4) gives «Juár».
        s = (s ?? "").Trim();
        return s.Length == 0 ? null : s.Length <= max ? s : s[..max];
    }

    /// <summary>Solo los dígitos del CP/teléfono (BriteVex los guarda con espacios y rayas).</summary>
    public static string Dig(string? s) => new((s ?? "").Where(char.IsDigit).ToArray());

    /// <summary>Estado activo en BriteVex: empieza con «1» o con «ALTA», sin importar mayúsculas.</summary>
    public static bool ActivoCpq(string? estado)
    {
        // Null or unrecognised text counts as inactive, which Fila turns into estatus «B». Values
        // such as «1», «10» and «alta» all count as active.
        var s = (estado ?? "").Trim().ToUpperInvariant();
        return s.StartsWith("1") || s.StartsWith("ALTA");
    }

    /// <summary>Estados de nacimiento del padrón IMSS, en texto libre, a su clave SAT.
    /// Clave «01» (Aguascalientes) … «32» (Zacatecas), en el orden del catálogo.</summary>
    public static readonly IReadOnlyDictionary<string, string> Estados = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
    {
        ["Aguascalientes"] = "01",
        ["Baja California"] = "02",
        ["Baja California Sur"] = "03",
        ["B.C.S."] = "03",
        ["Campeche"] = "04",
        ["Chiapas"] = "07",
        ["Chihuahua"] = "08",
        ["Ciudad de México"] = "09",
        ["Coahuila"] = "05",
        ["Colima"] = "06",
        ["Durango"] = "10",
        ["Guanajuato"] = "11",
        ["Guerrero"] = "12",
        ["Hidalgo"] = "13",
        ["Jalisco"] = "14",
        ["México"] = "15",
        ["Edo. de México"] = "15",
        ["Estado de México"] = "15",
        ["Michoacán"] = "16",
        ["Morelos"] = "17",
        ["Nayarit"] = "18",
        ["Nuevo León"] = "19",
        ["Oaxaca"] = "20",
        ["Puebla"] = "21",
        ["Querétaro"] = "22",
        ["Quintana Roo"] = "23",
        ["San Luis Potosí"] = "24",
        ["Sinaloa"] = "25",
        ["Sonora"] = "26",
        ["Tabasco"] = "27",
        ["Tamaulipas"] = "28",
        ["Tlaxcala"] = "29",
        ["Veracruz"] = "30",
        ["Yucatán"] = "31",
        ["Zacatecas"] = "32",
    };

    /// <summary>Departamento truncado a 30 caracteres; vacío o «SIN DEP…» devuelve null.</summary>
    public static string Depto(string? s)
    {
        s = (s ?? "").Trim();
        // The «SIN DEP» test runs after trimming and is case-sensitive. Foto uses Depto, while
        // Fila truncates the department with T and keeps such values.
        return s.Length == 0 || s.StartsWith("SIN DEP") ? null : s.Length <= 30 ? s : s[..30];
    }

    // ----- Identificadores y catálogos -----

    /// <summary>CURP en mayúsculas, solo si tiene 18 caracteres.</summary>
    public static string Curp(string? s)
    {
        // Only the length is checked: a 17- or 19-character value becomes null rather than being
        // cut.
        var c = (s ?? "").Trim().ToUpperInvariant();
        return c.Length == 18 ? c : null;
    }

    /// <summary>RFC en mayúsculas, solo si tiene 12 o 13 caracteres.</summary>
    public static string Rfc(string? s)
    {
        var r = (s ?? "").Trim().ToUpperInvariant();
        return r.Length is 12 or 13 ? r : null;
    }

    /// <summary>NSS con solo dígitos, válido si tiene 10 u 11 posiciones.</summary>
    public static string Nss(string? s)
    {
        // Separators are stripped first, so «12 34-567 8901» counts as 11 digits and is kept; any
        // other digit count becomes null.
        var nss = Dig(s);
        return nss.Length is 10 or 11 ? nss : null;
    }

    /// <summary>Nombre del empleado: el nombre largo de BriteVex cuando existe; si no, nombre, paterno y materno;
    /// si tampoco hay, «Empleado» seguido del código.</summary>
    public static string NombreCompleto(EmpleadoNominaCpq e)
    {
        // Each part is trimmed, capped at 80 characters and uppercased. A missing part becomes an
        // empty string so the join can drop it.
        var paterno = T(e.Paterno, 80)?.ToUpperInvariant() ?? "";
        var materno = T(e.Materno, 80)?.ToUpperInvariant() ?? "";
        var nombre = T(e.Nombre, 80)?.ToUpperInvariant() ?? "";

        var largo = T(e.NombreLargo, 100)?.ToUpperInvariant();
        // A non-empty long name, capped at 100 characters, always wins. Otherwise the parts are
        // joined by single spaces in nombre, paterno, materno order, and with nothing at all the
        // code is used, so the name is never empty.
        if (largo is null) largo = string.Join(' ', new[] { nombre, paterno, materno }.Where(x => x.Length > 0));

        return largo.Length > 0 ? largo : $"Empleado {e.Codigo}";
    }

    // ----- Fechas -----

    /// <summary>Si el empleado reingresó, el ingreso vigente es el reingreso.</summary>
    public static DateTime? Ingreso(EmpleadoNominaCpq e)
    {
        // The re-entry date is used only when both dates exist and it is strictly later than the
        // hire date. Otherwise the hire date, possibly null, is returned, and the time of day is
        // dropped.
        DateTime? f = e.FechaReingreso is { } r && e.FechaAlta is { } a && r > a ? r : e.FechaAlta;
        return f?.Date;
    }

    // ----- Construcción de la fila -----

    /// <summary>
    /// Parámetros de la fila de <c>BenefEmpleados</c> a partir de un empleado de BriteVex Nóminas. Solo lleva los campos que
    /// BriteVex trae; el resto queda en NULL y se completa a mano en el expediente.
    /// </summary>
    public static object Fila(EmpleadoNominaCpq e, string empresa, string usuario, string origen = "Traído de BriteVex Nóminas")
    {
        var paterno = T(e.Paterno, 80)?.ToUpperInvariant() ?? "";
        var materno = T(e.Materno, 80)?.ToUpperInvariant() ?? "";
        var nombre = T(e.Nombre, 80)?.ToUpperInvariant() ?? "";
        var activo = ActivoCpq(e.Estado);

        var nombreCpq = NombreCompleto(e);

        // Consumers read these property names, so renaming one changes what they receive. sd and
        // sdi are kept only when positive. ent is filled only when the trimmed Entidad is a
        // case-insensitive key of Estados. tsal maps text starting «NINGUN», «NO APL» or «SI APL»
        // to 0, 1 or 2 and anything else to null. baja is set only for an inactive employee.
        return new
        {
            completo = nombreCpq,
            paterno = paterno.Length > 0 ? paterno : null,
            materno = materno.Length > 0 ? materno : null,
            nombre = nombre.Length > 0 ? nombre : null,
            curp = Curp(e.Curp),
            rfc = Rfc(e.Rfc),
            nss = Nss(e.Nss),
            cp = T(Dig(e.Cp), 5),
            correo = T(e.Correo, 50),
            tel = T(Dig(e.Telefono), 20),
            ingreso = Ingreso(e),
            sd = e.Sd is > 0 ? e.Sd : null,
            sdi = e.Sdi is > 0 ? e.Sdi : null,
            per = T(e.Periodicidad, 2),
            puesto = T(e.Puesto, 30),
            depto = T(e.Departamento, 30),
            ent = e.Entidad is not null && Estados.TryGetValue(e.Entidad.Trim(), out var ef) ? ef : null,
            tsal = (e.Base ?? "").Trim().ToUpperInvariant() switch { var b when b.StartsWith("NINGUN") => (byte)0, var b when b.StartsWith("NO APL") => (byte)1, var b when b.StartsWith("SI APL") => (byte)2, _ => (byte?)null },
            umf = T(e.Umf, 3),
            estatus = activo ? "A" : "B",
            baja = activo ? null : e.FechaBaja?.Date,
            notas = $"{origen} ({empresa})",
            u = usuario,
            codigo = T(e.Codigo, 20),
        };
    }

    /// <summary>
    /// Foto de los datos de BriteVex que se conservan del trabajador.
    /// </summary>
    public static FotoEmpleadoCpq Foto(EmpleadoNominaCpq e)
    {
        // Identifiers and name follow the same rules as Fila. Codigo becomes an empty string
        // rather than null, and Estado keeps only its first character, uppercased.
        var f = new FotoEmpleadoCpq
        {
            Codigo = T(e.Codigo, 20) ?? "",
            Nombre = NombreCompleto(e),
            Curp = Curp(e.Curp),
            Rfc = Rfc(e.Rfc),
            Nss = Nss(e.Nss),
            Estado = T(e.Estado, 1)?.ToUpperInvariant(),
        };
        // Dates are stored without their time of day.
        f.FechaAlta = e.FechaAlta?.Date;
        f.FechaReingreso = e.FechaReingreso?.Date;
        f.FechaBaja = e.FechaBaja?.Date;
        f.Puesto = T(e.Puesto, 30);
        f.Departamento = Depto(e.Departamento);
        f.Sd = e.Sd is > 0 ? e.Sd : null;
        f.Sdi = e.Sdi is > 0 ? e.Sdi : null;
        f.Periodicidad = T(e.Periodicidad, 2);
        return f;
    }
}
