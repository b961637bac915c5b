/*
 * Maps a phone-number identifier to the company that owns it, and chooses the identifier to send
 * from. RecargarAsync reads the WA_PHONE_NUMBER_ID setting from each registered company's
 * database. At most every two minutes it swaps in a new number-to-company map and ambiguous set
 * under _sync, and EmpresaDeNumeroAsync reads both through that cache. NumeroParaEnviarAsync keeps
 * its own cache per connection string with the same lifetime, and Invalidar clears both caches so
 * the next call reloads.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Http;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services
{
    public static class WhatsAppNumeros
    {
        public const string ClaveConfig = "WA_PHONE_NUMBER_ID";
        public const string ItemNumero = "WA_PhoneNumberId";

        private static readonly object _sync = new();
        private static Dictionary<string, string> _numEmpresa = new(System.StringComparer.Ordinal);
        private static HashSet<string> _ambiguos = new(System.StringComparer.Ordinal);
        /// <summary>
        /// MinValue makes the first RecargarAsync call load at once; Invalidar resets it to the
        /// same value to force the next reload.
        /// </summary>
        private static DateTime _cargadoUtc = DateTime.MinValue;
        private static readonly TimeSpan _ttl = TimeSpan.FromMinutes(2);

        private static readonly ConcurrentDictionary<string, (string valor, DateTime cuando)> _cfgPorCadena = new();

        public static void Invalidar()
        {
            lock (_sync) { _cargadoUtc = DateTime.MinValue; }
            _cfgPorCadena.Clear();
        }

        public static string Normalizar(string v) => (v ?? "").Trim();

        public static List<(string numero, string cadena)> DividirPorNumero(string rawBody) =>
            WhatsAppWebhookLotes.DividirPorNumero(rawBody);

        public static Task PrecargarAsync(BridgePoolRegistry registry, ICompanyContext company, ILogger log) =>
            RecargarAsync(registry, company, log);

        /// <summary>
        /// An exception from the registry yields null, as does a missing default.
        /// </summary>
        private static string EmpresaPorDefecto(BridgePoolRegistry registry)
        {
            try
            {
                return registry.GetDefault()?.EmpresaId;
            }
            catch
            {
                return null;
            }
        }

        private static async Task RecargarAsync(BridgePoolRegistry registry, ICompanyContext company, ILogger log)
        {
            // Only the age check runs under the lock; the database reads run outside it into fresh
            // collections, so readers keep the previous pair until the final swap.
            lock (_sync) { if ((DateTime.UtcNow - _cargadoUtc) < _ttl) return; }

            var map = new Dictionary<string, string>(System.StringComparer.Ordinal);
            var ambiguos = new HashSet<string>(System.StringComparer.Ordinal);

            foreach (var ep in registry.GetAll())
            {
                if (string.IsNullOrWhiteSpace(ep.EmpresaId)) continue;
                try
                {
                    var cs = company.GetConnectionStringFor(ep.EmpresaId);
                    using var db = new SqlConnection(cs);
                    var raw = await db.QueryFirstOrDefaultAsync<string>(
                        "SELECT TOP 1 ValorTexto FROM dbo.ApplicationConfiguration WITH (NOLOCK) WHERE [Clave] = @c",
                        new { c = ClaveConfig }, commandTimeout: 5);
                    var valor = Normalizar(raw);
                    if (valor.Length == 0) continue;

                    // A value already mapped to a different company, compared ignoring case, is
                    // marked ambiguous; the same company listing it again is not.
                    if (map.TryGetValue(valor, out var otra) &&
                        !string.Equals(otra, ep.EmpresaId, System.StringComparison.OrdinalIgnoreCase))
                    {
                        ambiguos.Add(valor);
                        log?.LogError("[WA-NUM] PhoneNumberId duplicado: {Num} en {A} vs {B}. Se descarta por seguridad.",
                            valor, otra, ep.EmpresaId);
                        continue;
                    }
                    map[valor] = ep.EmpresaId;
                }
                catch (System.Exception ex)
                {
                    // A company whose database can't be read is skipped rather than failing the
                    // whole reload, so its number is absent from the map.
                    log?.LogWarning(ex, "[WA-NUM] No se pudo leer " + ClaveConfig + " para {EmpresaId}", ep.EmpresaId);
                }
            }

            // Removing ambiguous values afterwards also drops the entry of the first company,
            // which was added before the clash appeared.
            foreach (var v in ambiguos) map.Remove(v);

            // Both collections and the timestamp are replaced together, so readers never pair a
            // new map with an old ambiguous set.
            lock (_sync)
            {
                _numEmpresa = map;
                _ambiguos = ambiguos;
                _cargadoUtc = DateTime.UtcNow;
            }
        }

        public static async Task<string> EmpresaDeNumeroAsync(
            string phoneNumberId, BridgePoolRegistry registry, ICompanyContext company, IConfiguration cfg, ILogger log)
        {
            var num = Normalizar(phoneNumberId);
            await RecargarAsync(registry, company, log);

            Dictionary<string, string> map;
            HashSet<string> ambiguos;
            lock (_sync) { map = _numEmpresa; ambiguos = _ambiguos; }

            // An empty identifier goes to the default company only when no company has a number
            // configured at all; otherwise it gets null.
            if (num.Length == 0)
            {
                return (map.Count == 0 && ambiguos.Count == 0) ? EmpresaPorDefecto(registry) : null;
            }

            if (ambiguos.Contains(num)) return null;
            if (map.TryGetValue(num, out var emp)) return emp;

            // An identifier owned by no company but equal to the WhatsApp:PhoneNumberId setting
            // goes to the registry's default company.
            var legacy = Normalizar(cfg["WhatsApp:PhoneNumberId"]);
            if (legacy.Length > 0 && string.Equals(legacy, num, System.StringComparison.Ordinal))
                return EmpresaPorDefecto(registry);

            return null;
        }

        public static async Task<string> NumeroParaEnviarAsync(HttpContext ctx, IConfiguration cfg, ICompanyContext company)
        {
            // A number already stored on the request under WA_PhoneNumberId takes precedence over
            // configuration and the database.
            if (ctx != null && ctx.Items.TryGetValue(ItemNumero, out var n) &&
                n is string ns && ns.Length > 0) return ns;

            var fallback = (cfg["WhatsApp:PhoneNumberId"] ?? "").Trim();
            if (company == null) return fallback;

            try
            {
                var cs = company.ConnectionString;
                if (string.IsNullOrWhiteSpace(cs)) return fallback;

                if (_cfgPorCadena.TryGetValue(cs, out var ce) &&
                    (DateTime.UtcNow - ce.cuando) < _ttl)
                {
                    return ce.valor.Length > 0 ? ce.valor : fallback;
                }

                using var db = new SqlConnection(cs);
                var raw = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 ValorTexto FROM dbo.ApplicationConfiguration WITH (NOLOCK) WHERE [Clave] = @c",
                    new { c = ClaveConfig }, commandTimeout: 5);
                var valor = Normalizar(raw);
                // Empty results are cached too, so a company without the setting uses the
                // configuration fallback for two minutes without querying again.
                _cfgPorCadena[cs] = (valor, DateTime.UtcNow);
                return valor.Length > 0 ? valor : fallback;
            }
            catch
            {
                // Any failure, such as a bad connection string or a timeout, returns the
                // configuration fallback.
                return fallback;
            }
        }
    }
}
