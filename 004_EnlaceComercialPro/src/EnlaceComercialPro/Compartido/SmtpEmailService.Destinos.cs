/*
 * The recipient choice the invoice controller calls on SmtpEmailService, written from its callers:
 * the first address given that is not blank, trimmed; null when there is none.
 */
namespace EnlaceComercialPro.Services
{
    public partial class SmtpEmailService
    {
        public static string? ResolverEmailDestino(params string?[] candidatos)
        {
            foreach (var c in candidatos)
                if (!string.IsNullOrWhiteSpace(c)) return c.Trim();
            return null;
        }
    }
}
