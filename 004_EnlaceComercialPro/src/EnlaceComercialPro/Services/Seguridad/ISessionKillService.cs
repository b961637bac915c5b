/*
 * Ends the session of the user with the given uid, passing a reason string.
 */
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services.Seguridad
{
    public interface ISessionKillService
    {
        Task MatarSesionAsync(int uid, string motivo);
    }
}
