/*
 * System mail relay contract: a reset mail built from an address, URL and name, and a general HTML
 * mail with optional text body, both returning success.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services
{
    public interface ISystemMailRelay
    {
        Task<bool> EnviarResetAsync(string toEmail, string resetUrl, string nombre);
        Task<bool> EnviarCorreoAsync(string toEmail, string subject, string htmlBody, string? textBody = null);
    }
}
