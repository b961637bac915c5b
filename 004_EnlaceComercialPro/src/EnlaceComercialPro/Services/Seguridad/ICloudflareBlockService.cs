/*
 * Cloudflare blocking: an enabled flag, a timed block for an ip key with a signal and seconds, and
 * a purge that returns a count.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services.Seguridad
{
    public interface ICloudflareBlockService
    {
        bool Habilitado { get; }
        Task BloquearAsync(string ipKey, string sig, int banSeg);
        Task<int> PurgarExpiradasAsync();
    }
}
