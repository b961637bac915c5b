/*
 * Decides whether a lead's origin passes a scoring rule's Origen filter by splitting the pattern
 * on commas and testing each piece in turn until one matches.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Matching del filtro "Origen" de una regla de scoring.
/// <para>
/// El patrón puede contener UNO o MÁS orígenes separados por comas. Coincide si el origen del lead coincide con
/// AL MENOS UNO de ellos. Un patrón sin "%" es una coincidencia exacta (trim, sin distinguir mayúsculas);
/// terminado en "%" es coincidencia por el principio (StartsWith), también sin distinguir mayúsculas; "%" solo
/// coincide con cualquier origen. Args: <c>origenLead</c> (campo origen/sector del lead) y <c>patron</c>
/// (columna Origen de la regla). Un origen de lead vacío no coincide nunca.
/// </para>
/// </summary>
public static class OrigenMatcher
{
    public static bool Coincide(string? origenLead, string patron)
    {
        var o = (origenLead ?? "").Trim();
        if (string.IsNullOrWhiteSpace(patron) || o.Length == 0) return false;
        foreach (var parte in patron.Split(',', StringSplitOptions.RemoveEmptyEntries))
        {
            var p = parte.Trim();
            // Pieces made only of spaces survive RemoveEmptyEntries and are skipped here, so "Web,
            // ,Feria" behaves like "Web,Feria".
            if (p.Length == 0) continue;
            if (p == "%") return true;
            if (p.EndsWith("%", StringComparison.Ordinal))
            {
                // Only the trailing "%" is removed. "Web%" tests the prefix "Web", so "web-form"
                // matches while "Feria web" does not, and a "%" anywhere else is compared
                // literally.
                if (o.StartsWith(p[..^1], StringComparison.OrdinalIgnoreCase)) return true;
            }
            else if (o.Equals(p, StringComparison.OrdinalIgnoreCase)) return true;
        }
        return false;
    }
}
