/*
 * Resolves the secret used to sign unsubscribe tokens. A non-blank configuration value is returned
 * directly and never cached. Otherwise the value is read from CRM_Config_Sistema; if it is absent,
 * a random 32-byte base64 value is generated, inserted and read back. The database result is
 * cached under the connection's database name, so each company database keeps one secret for the
 * life of the process.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox
{
    /// <summary>
    /// Secreto HMAC para el enlace de baja de la lista de email (un solo click).
    /// Resolucion: appsettings "Mail.UnsubSecret", luego el sistema
    /// CRM_Config_Sistema ("Mail.UnsubSecret"), luego uno aleatorio que se guarda
    /// en CRM_Config_Sistema. Se cachea por empresa.
    /// </summary>
    public static class MailUnsubSecretProvider
    {
        private const string Clave = "Mail.UnsubSecret";
        /// <summary>
        /// Keys are database names compared case-insensitively, and only non-empty secrets are
        /// stored.
        /// </summary>
        private static readonly ConcurrentDictionary<string, string> Cache
            = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public static async Task<string> ObtenerAsync(IConfiguration config, ICrmDbContext crm)
        {
            var cfg = config?[Clave];
            if (!string.IsNullOrWhiteSpace(cfg)) return cfg;

            string empresa;
            // When DatabaseName throws or is null, every such call shares the empty-string cache
            // entry.
            try { empresa = crm.DatabaseName ?? ""; } catch { empresa = ""; }
            if (Cache.TryGetValue(empresa, out var pre) && !string.IsNullOrEmpty(pre)) return pre;

            using var cn = crm.OpenConnection();
            var sis = await cn.QueryFirstOrDefaultAsync<string>(
                "SELECT Valor FROM CRM_Config_Sistema WHERE Clave = @k",
                new { k = Clave });
            if (string.IsNullOrWhiteSpace(sis))
            {
                var nuevo = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));
                sis = nuevo;
                try { sis = sis.Trim(); } catch { }
                try
                {
                    // Insert errors are ignored, such as when another caller stored a value first.
                    // The re-read below then picks up whichever value the table holds.
                    await cn.ExecuteAsync(
                        "INSERT INTO CRM_Config_Sistema (Clave, Valor) VALUES (@k, @v)",
                        new { k = Clave, v = sis });
                }
                catch { }
                // Reading back after the insert lets concurrent callers end up on the stored
                // value. If nothing is found, the freshly generated value is used.
                sis = await cn.QueryFirstOrDefaultAsync<string>(
                    "SELECT Valor FROM CRM_Config_Sistema WHERE Clave = @k",
                    new { k = Clave }) ?? nuevo;
            }
            // Trimming keeps surrounding whitespace in a stored value from changing the HMAC key.
            sis = sis.Trim();
            if (!string.IsNullOrEmpty(sis)) Cache[empresa] = sis;
            return sis;
        }
    }
}
