/*
 * Resolves an incoming phone number to one customer by comparing its last ten digits with every
 * WhatsApp and Persona_WhatsApp value in the ZOO.vBotFicha view. UltimosDiez reduces the input to
 * digits and keeps the tail. ResolverAsync loads every row that has either number, matches digit
 * suffixes in memory, and returns one of three results: no match, an ambiguous match, or a single
 * customer.
 */
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Choma un número de WhatsApp contra BD y resuelve qué cliente corresponde.
    /// </summary>
    public static class WhatsAppClienteResolver
    {
        public sealed class ClienteWa
        {
            public int BusinessEntityID { get; set; }
            public string NombreCompleto { get; set; } = "";
            public string Empresa { get; set; }
        }

        /// <summary>
        /// Every non-digit is stripped, so "+52 (55) 1234-5678" becomes "525512345678" and yields
        /// "5512345678"; fewer than ten digits, including null input, gives null.
        /// </summary>
        public static string UltimosDiez(string tel)
        {
            var soloDigitos = new string((tel ?? "").Where(char.IsDigit).ToArray());
            if (soloDigitos.Length < 10) return null;
            return soloDigitos.Substring(soloDigitos.Length - 10);
        }

        public static async Task<(ClienteWa Cliente, bool ambiguo)> ResolverAsync(SqlConnection db, string telefono)
        {
            var ult = UltimosDiez(telefono);
            if (ult == null) return (null, false);

            const string sql = @"
SELECT BusinessEntityID, NombreCompleto, WhatsApp, Persona_WhatsApp, Empresa
FROM ZOO.vBotFicha
WHERE (WhatsApp IS NOT NULL AND WhatsApp <> '')
   OR (Persona_WhatsApp IS NOT NULL AND Persona_WhatsApp <> '')";

            var rows = await db.QueryAsync<(int? BusinessEntityID, string NombreCompleto, string WhatsApp, string Persona_WhatsApp, string Empresa)>(sql);
            var matches = rows.ToList()
                .Where(f =>
                    (f.WhatsApp != null && new string(f.WhatsApp.Where(char.IsDigit).ToArray()).EndsWith(ult)) ||
                    (f.Persona_WhatsApp != null && new string(f.Persona_WhatsApp.Where(char.IsDigit).ToArray()).EndsWith(ult)))
                .ToList();

            if (matches.Count == 0) return (null, false);
            // Several rows with the same BusinessEntityID still count as one customer. Only
            // distinct IDs make the result ambiguous, and then no customer is returned.
            if (matches.Select(m => m.BusinessEntityID).Distinct().Count() > 1) return (null, true);

            var f0 = matches[0];
            return (new ClienteWa
            {
                BusinessEntityID = f0.BusinessEntityID!.Value,
                NombreCompleto = f0.NombreCompleto ?? "",
                Empresa = f0.Empresa
            }, false);
        }
    }
}
