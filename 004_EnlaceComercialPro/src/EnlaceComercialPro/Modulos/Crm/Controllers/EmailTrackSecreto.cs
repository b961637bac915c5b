using EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Crm.Controllers;

public partial class EmailTrackController
{
    /// <summary>
    /// The HMAC secret of the tracking and unsubscribe tokens (MailUnsubSecretProvider). When it
    /// cannot be read (no CRM database), "" is returned and no token verifies.
    /// </summary>
    internal static async Task<string> ResolverSecretoAsync(IConfiguration config, ICrmDbContext crm)
    {
        try { return await MailUnsubSecretProvider.ObtenerAsync(config, crm); }
        catch { return ""; }
    }
}
