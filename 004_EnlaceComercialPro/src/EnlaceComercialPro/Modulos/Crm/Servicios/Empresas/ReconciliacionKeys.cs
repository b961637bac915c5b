/*
 * Holds the key checks used when reconciling companies. A BusinessEntityID counts only when it is
 * positive. An RFC counts only when its trimmed, uppercased form has 12 or 13 characters, is not
 * all hyphens, and is not one of two generic values. SitioWebSaneo reduces a website to null
 * unless it passes character and pattern checks.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas
{
    /// <summary>
    /// Normalización de BeID y RFC para reconciliación y fusión de empresas.
    /// </summary>
    public static class ReconciliacionKeys
    {
        private static readonly string[] _rfcComodin = { "XAXX010101000", "XEXX010101000" };

        /// <summary>
        /// Null, zero and negative IDs return false.
        /// </summary>
        public static bool BeidConfiable(int? beid) => beid is > 0;

        /// <summary>Acepta RFC de 12–13 caracteres y rechaza los RFC genéricos conocidos.
        /// </summary>
        public static bool RfcConfiable(string rfc)
        {
            if (string.IsNullOrEmpty(rfc)) return false;
            // Trimming and uppercasing first means that ' xaxx010101000 ' is still caught by the
            // ordinal comparison below.
            var upper = rfc.Trim().ToUpperInvariant();
            if (upper.Length < 12 || upper.Length > 13) return false;
            // Debe tener al menos un carácter distinto de guion.
            if (upper.Replace("-", "").Length == 0) return false;
            foreach (var comodin in _rfcComodin)
            {
                if (string.Equals(upper, comodin, StringComparison.Ordinal)) return false;
            }
            return true;
        }
    }

    /// <summary>
    /// Saneamiento de la página web al sincronizar empresas desde BriteVex hacia el CRM.
    /// Descarta valores con marcado u otros caracteres no válidos.
    /// </summary>
    public static class SitioWebSaneo
    {
        private static readonly System.Text.RegularExpressions.Regex _tldPlausible =
            new(@"^[a-z]{2,}(\.[a-z]{2,})?$",
                System.Text.RegularExpressions.RegexOptions.Compiled);

        public static string? Limpiar(string? sitioWeb)
        {
            if (string.IsNullOrWhiteSpace(sitioWeb)) return null;
            var s = sitioWeb.Trim();
            if (s.Length > 500) return null;
            if (s.Contains('<') || s.Contains('>') || s.Contains(' ') || s.Contains('%') || s.Contains('"')) return null;
            // The last label of the host (scheme, path, query and port aside) must be at least two
            // letters, ignoring case. 'ejemplo.mx', 'Ejemplo.mx' and 'https://www.ejemplo.com.mx/x'
            // are kept.
            var host = s;
            var sep = host.IndexOf("://", StringComparison.Ordinal);
            if (sep >= 0) host = host.Substring(sep + 3);
            var fin = host.IndexOfAny(new[] { '/', '?', '#', ':' });
            if (fin >= 0) host = host.Substring(0, fin);
            var tld = host.Substring(host.LastIndexOf('.') + 1).ToLowerInvariant();
            if (!_tldPlausible.IsMatch(tld)) return null;
            return s;
        }
    }
}
