/*
 * Contract for driver app access per company: read status rows, activate one operator by phone, or
 * revoke one; both changes receive the acting user and IP.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    /// <summary>
    /// Acceso "desde la app" para choferes: estado por empresa, activación y revocación.
    /// </summary>
    public interface IAccesoAppChofer
    {
        Task<List<AppChoferEstadoFila>> EstadoAsync(string empresa);
        Task<AppChoferResultado> ActivarAsync(string empresa, int operadorId, string telefono, string? nombre, string quien, string ip);
        Task<int> RevocarAsync(string empresa, int operadorId, string quien, string ip);
    }
}
