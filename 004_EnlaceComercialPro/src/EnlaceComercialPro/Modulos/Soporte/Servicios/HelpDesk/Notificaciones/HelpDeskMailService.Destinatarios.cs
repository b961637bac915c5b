/*
 * Reads admin notification addresses from the ECP database through _db, normalizes them, and turns
 * any failure into a logged empty list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Mail;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones
{
    public partial class HelpDeskMailService : IHelpDeskMailService
    {
        private async Task<List<string>> ObtenerDestinatariosAdminAsync()
        {
            try
            {
                // ISNULL(..., 1) treats rows with NULL notificar or esActivo as opted in and
                // active, while blank or NULL emails are excluded here.
                const string sql = @"
SELECT DISTINCT LTRIM(RTRIM(email)) AS email
FROM ECPTickHelpDeskUsuarios
WHERE roleSistema = 'ADMIN'
  AND ISNULL(notificar, 1) = 1
  AND ISNULL(esActivo, 1) = 1
  AND LTRIM(RTRIM(ISNULL(email, ''))) <> '';
";

                using var conn = _db.OpenEcpConnection();
                var emails = await conn.QueryAsync<string>(sql);

                return emails
                    .Select(x => (x ?? "").Trim())
                    .Where(x => x.Length > 0)
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .ToList();
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error obteniendo correos de administradores desde ECPTickHelpDeskUsuarios.");
                // This is the same result as when no admin qualifies, so only the log tells a
                // failed lookup apart.
                return new List<string>();
            }
        }
    }
}
