// Types the ContraRecibo and Finanzas controller pieces use and that stand nowhere in the source;
// written from their callers with only the members they read.
namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public sealed class ValidarFacturaResult
    {
        public long DocumentID { get; set; }
        public string FolioBd { get; set; } = "";
        public string FolioCompleto { get; set; } = "";
        public string? Error { get; set; }
    }

    public sealed record FacturaResolucionCR(DateTime EffectiveDate, decimal SubTotal, decimal Impuestos, decimal Total,
        bool IncluyeIva, string? Referencia, string? Term, string? Fecha);

    internal sealed class ConcValidacionPar
    {
        public int Status { get; set; }
        public string? Error { get; set; }
        public decimal Abono { get; set; }
        public decimal MontoPago { get; set; }
        public string? Folio { get; set; }
    }

    /// <summary>A row of [cat].[VConfiguracionCR]: the customer's counter-receipt page (CRPDF) whose
    /// PDF link rep-pdf follows.</summary>
    public sealed class VCR_Cliente
    {
        public string? CRPDF { get; set; }
        public string? Cliente { get; set; }
        public string? point => CRPDF;

        public string? CrpDestinoLink(string? html)
        {
            if (string.IsNullOrEmpty(html)) return null;
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(html,
                         "href\\s*=\\s*[\"']([^\"']+)[\"']", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
            {
                var href = System.Net.WebUtility.HtmlDecode(m.Groups[1].Value.Trim());
                if (!href.Contains(".pdf", StringComparison.OrdinalIgnoreCase)) continue;
                return Uri.TryCreate(CRPDF, UriKind.Absolute, out var pagina) && Uri.TryCreate(pagina, href, out var destino)
                    ? destino.ToString() : href;
            }
            return null;
        }
    }
}
