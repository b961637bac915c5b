/*
 * Compares each linked pair in dbo.NominaExpedienteLiga, meaning the expediente row in
 * NominasEmpleados against the employee in Empleados with the same code, and reports where the
 * CURP, RFC or NSS disagree. RevisarAsync opens its own connection and runs a single query. It
 * then builds one Diferencia per row, listing either the mismatching fields or a marker that the
 * employee is absent. Only rows with something to report are returned. Norm and Distinto define
 * the comparison: punctuation, spaces and case are ignored, and an empty side is never a
 * difference.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

// ===========================================================================
// Revisión de la liga código-briteVex ↔ expediente:
//   ¿alguna pareja vinculada trae CURP, RFC o NSS que difieran entre las dos bases?
// ===========================================================================
public static class NominaLigaRevision
{
    /// <summary>
    /// Campos holds the names of the differing identifiers, or the single absence marker when no
    /// employee matched.
    /// </summary>
    public sealed class Diferencia
    {
        public string Codigo { get; set; } = "";
        public string Expediente { get; set; } = "";
        public string? EnBritevex { get; set; }
        public List<string> Campos { get; set; } = [];
    }

    private sealed class FilaLiga
    {
        public string Codigo { get; set; } = "";
        public string? Nombre { get; set; }
        public string? Curp { get; set; }
        public string? Rfc { get; set; }
        public string? Nss { get; set; }
        public bool Existe { get; set; }
        public string? NombreCpq { get; set; }
        public string? CurpCpq { get; set; }
        public string? RfcCpq { get; set; }
        public string? NssCpq { get; set; }
    }

    /// <summary>
    /// Keeps only letters and digits and uppercases them; for example, "ab-12 3" becomes "AB123",
    /// and null becomes "".
    /// </summary>
    public static string Norm(string? s) =>
        new string((s ?? "").Where(char.IsLetterOrDigit).ToArray()).ToUpperInvariant();

    public static bool Distinto(string? a, string? b)
    {
        var x = Norm(a); var y = Norm(b);
        // Both normalized values must be non-empty, so a value missing on either side is never
        // reported; "gar-80" and "GAR80" count as equal.
        return x.Length > 0 && y.Length > 0 && x != y;
    }

    public static async Task<List<Diferencia>> RevisarAsync(string personalCs)
    {
        // The join to Empleados trims, uppercases and strips inner spaces from both codes, so " ab
        // 12" matches "AB12". The LEFT JOINs keep every link row, and Existe is 1 only when an
        // Empleados row matched. Payroll keeps only the first 4 (CURP) and last 8 (CURP1) characters
        // of the CURP, so the employee's CURP is cut to the same 12 before comparing.
        const string sql =
            """
            SELECT l.CodigoEmpleado AS Codigo, ne.EmployeeName AS Nombre, ne.CURP + ne.CURP1 AS Curp, ne.RFC AS Rfc, ne.SocialSecurityNumber AS Nss,
                   CASE WHEN e.CodigoEmpleado IS NULL THEN 0 ELSE 1 END AS Existe,
                   LEFT(LTRIM(e.CURP), 4) + RIGHT(RTRIM(e.CURP), 8) AS CurpCpq, e.RFC AS RfcCpq, e.Social_Sec_No AS NssCpq, e.Nombre AS NombreCpq
            FROM dbo.NominaExpedienteLiga l
            LEFT JOIN dbo.NominasEmpleados ne ON ne.CodigoEmpleado = l.EmpleadoId
            LEFT JOIN dbo.Empleados e ON REPLACE(UPPER(LTRIM(RTRIM(e.CODIGOEMPLEADO))), ' ', '') = REPLACE(UPPER(LTRIM(RTRIM(l.CodigoEmpleado))), ' ', '');
            """;
        await using var cn = new SqlConnection(personalCs);
        await cn.OpenAsync();
        // Without an Empleados table there is nothing to compare, so an empty list is returned
        // instead of running the query.
        if (await cn.ExecuteScalarAsync<int?>("SELECT CASE WHEN OBJECT_ID(N'dbo.Empleados',N'U') IS NULL THEN 0 ELSE 1 END;") != 1) return [];
        var filas = await cn.QueryAsync<FilaLiga>(sql);
        var res = new List<Diferencia>();
        foreach (var f in filas)
        {
            var d = new Diferencia { Codigo = f.Codigo, Expediente = f.Nombre ?? "", EnBritevex = f.NombreCpq };
            // A missing employee is reported alone, because there is nothing to compare its
            // identifiers against.
            if (!f.Existe) d.Campos.Add("no está en britevex");
            else
            {
                if (Distinto(f.Curp, f.CurpCpq))   d.Campos.Add("CURP");
                if (Distinto(f.Rfc, f.RfcCpq))     d.Campos.Add("RFC");
                if (Distinto(f.Nss, f.NssCpq))     d.Campos.Add("NSS");
            }
            if (d.Campos.Count > 0) res.Add(d);
        }
        return res;
    }
}
