/*
 * The members ContabilidadAgenteBase and its controllers use that no piece declared: the bridge
 * base URL of the session, the accounting-database derivation (ContabilidadDbTenant.DerivarAsync)
 * and the SQL-identifier pattern (the one ContabilidadDbTenant checks names with). Written from
 * their callers.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers
{
    public abstract partial class ContabilidadAgenteBase
    {
        protected string _baseUrl => _bridgeFactory.BaseUrl;

        private static Task<string> DerivarContabDbTenant(string connectionString, ILogger logger)
            => SynoBex.Modulos.Contabilidad.ContabilidadDbTenant.DerivarAsync(connectionString, logger);

        [GeneratedRegex(@"^[A-Z0-9][A-Z0-9_-]{0,63}$", RegexOptions.IgnoreCase)]
        private static partial Regex SqlIdentPattern();
    }
}
