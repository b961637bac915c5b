/*
 * Builds an in-memory index of NominasEmpleados and uses it to decide which code a person has
 * there. CargarAsync reads every row once and hands it to Agregar, which records the code and each
 * well-formed NSS, CURP and RFC. It also stores salary and period type by code. Buscar finds a
 * person by NSS, then CURP, then RFC. Resolver chooses between a stored code and that fiscal
 * lookup. The index is filled only while loading; Buscar and Resolver only read it.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

// ===========================================================================
// Vinculación expediente NÓMINAS (NominasEmpleados) ↔ código del BASÉ (Empleados).
//
// Son DOS bases con REPARTO DE IDs DISTINTO, así que el código puede COINCIDIR y designar
// a personas DISTINTAS. Por eso la persona se busca por su IDENTIFICADOR FISCAL
// (NSS / CURP / RFC), no por el código.
// ===========================================================================

/// <summary>Las bases de Nóminas, indexadas por código y por identificador fiscal.</summary>
public sealed class IndiceNomina
{
    /// <summary>
    /// Resolver trusts a stored code only when it appears in this set. The comparison is
    /// case-insensitive.
    /// </summary>
    public HashSet<string> Codigos { get; } = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// NSS keys are digits only and CURP keys are already uppercased, so the default comparer is
    /// enough for both.
    /// </summary>
    public Dictionary<string, string> PorNss { get; } = [];
    public Dictionary<string, string> PorCurp { get; } = [];
    public Dictionary<string, string> PorRfc { get; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, string> Nombres { get; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, decimal> Sueldos { get; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, int> TiposPeriodo { get; } = new(StringComparer.OrdinalIgnoreCase);
}

public static class NominaVinculo
{
    /// <summary>
    /// For example, "12-345 678 90" becomes "1234567890"; null gives "".
    /// </summary>
    public static string SoloDigitos(string? s) => new((s ?? "").Where(char.IsDigit).ToArray());

    public static void Agregar(IndiceNomina ix, string codigo, string? nss, string? curpi, string? curpf, string? rfc, string? nombre = null)
    {
        codigo = (codigo ?? "").Trim();
        // A row with a blank code is skipped entirely, so none of its identifiers are indexed.
        if (codigo.Length == 0) return;
        ix.Codigos.Add(codigo);
        // TryAdd keeps the first row seen for a code or identifier; later duplicates are ignored.
        if (nombre is not null) ix.Nombres.TryAdd(codigo, nombre.Trim());
        var n = SoloDigitos(nss);
        // An NSS with fewer than 10 digits is not indexed.
        if (n.Length >= 10) ix.PorNss.TryAdd(n, codigo);
        var ci = (curpi ?? "").Trim().ToUpperInvariant();
        var cf = (curpf ?? "").Trim().ToUpperInvariant();
        // The CURP is stored in two columns and is indexed only when they are 4 and 8 characters
        // long. "ABCD" plus "EFGHIJ78" gives the 12-character key that Buscar rebuilds from a full
        // 18-character CURP.
        if (ci.Length == 4 && cf.Length == 8) ix.PorCurp.TryAdd(ci + cf, codigo);
        var r = (rfc ?? "").Trim().ToUpperInvariant();
        if (r.Length >= 4) ix.PorRfc.TryAdd(r, codigo);
    }

    public static async Task<IndiceNomina> CargarAsync(IDbConnection ndb)
    {
        const string sql = """
            SELECT EmployeeId AS Codigo, CURP AS Curpi, CURP1 AS Curpf, RFC AS Rfc, SocialSecurityNumber AS Nss, EmployeeName AS Nombre,
                   Salario AS Sueldo, TipoPeriodoNomina AS TipoPeriodo
              FROM dbo.NominasEmpleados;
            """;
        var ix = new IndiceNomina();
        // Sueldo arrives as a double and is stored as a decimal rounded to two places; for
        // example, 1234.567 becomes 1234.57.
        var filas = await ndb.QueryAsync<(string? Codigo, string? Curpi, string? Curpf, string? Rfc, string? Nss, string? Nombre, double Sueldo, int TipoPeriodo)>(sql);
        foreach (var f in filas)
        {
            Agregar(ix, f.Codigo ?? "", f.Nss, f.Curpi, f.Curpf, f.Rfc, f.Nombre);
            if (!string.IsNullOrWhiteSpace(f.Codigo))
                ix.Sueldos.TryAdd(f.Codigo.Trim(), Math.Round((decimal)f.Sueldo, 2));
            // A period type of zero or less is not stored.
            if (!string.IsNullOrWhiteSpace(f.Codigo) && f.TipoPeriodo > 0)
                ix.TiposPeriodo.TryAdd(f.Codigo.Trim(), f.TipoPeriodo);
        }
        return ix;
    }

    /// <summary>
    /// Returns the matched code together with the identifier that found it, trying NSS first, then
    /// CURP, then RFC, or (null, null) when nothing matches.
    /// </summary>
    public static (string? Codigo, string? Por) Buscar(IndiceNomina ix, string? nss, string? curp, string? rfc)
    {
        var n = SoloDigitos(nss);
        if (n.Length >= 10 && ix.PorNss.TryGetValue(n, out var cn)) return (cn, "NSS");
        var cu = (curp ?? "").Trim().ToUpperInvariant();
        // Drops characters 5 to 10 of an 18-character CURP, so "ABCD123456EFGHIJ78" is looked up
        // as "ABCDEFGHIJ78".
        if (cu.Length == 18 && ix.PorCurp.TryGetValue(cu[..4] + cu[10..], out var ccu)) return (ccu, "CURP");
        var rf = (rfc ?? "").Trim().ToUpperInvariant();
        // The RFC must match the whole indexed string, not a prefix.
        if (rf.Length >= 4 && ix.PorRfc.TryGetValue(rf, out var crf)) return (crf, "RFC");
        return (null, null);
    }

    /// <summary>
    /// Resuelve el código del BASÉ de un empleado de expediente: si el código guardado existe en
    /// Nóminas, ese manda. Si el código guardado no existe, se devuelve lo que se encuentre por
    /// identificador fiscal sin marcarlo como vinculado y con una nota para revisarlo a mano.
    /// Sin código guardado se busca por identificador fiscal.
    /// </summary>
    public static (string? Codigo, bool Vinculado, string? NotaRevision) Resolver(
        IndiceNomina ix, string? guardado, string? nss, string? curp, string? rfc)
    {
        var g = (guardado ?? "").Trim();
        if (g.Length > 0)
        {
            if (ix.Codigos.Contains(g)) return (g, true, null);
            // The note is returned even when the lookup finds nothing; in that case it simply
            // lacks the suffix naming the linked code.
            var (h, por) = Buscar(ix, nss, curp, rfc);
            return (h, false, $"⚠ CÓDIGO ESCRITO A MANO («{g}», sin datos en el servidor): NO se cambia solo"
                + (h is not null ? $" — el identificador fiscal ({por}) de este empleado está ligado al {h}" : ""));
        }
        // A code found by fiscal identifier is returned unlinked and without a note.
        return (Buscar(ix, nss, curp, rfc).Codigo, false, null);
    }
}

public sealed class PaquetePlantaOpciones
{
    public bool Bajas { get; set; }
    public bool Puesto { get; set; }
    public bool Ingreso { get; set; }
    public string? Periodo { get; set; }
    public bool Recibos { get; set; }
    public bool Documentos { get; set; }
}
