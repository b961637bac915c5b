/*
 * Saves a list of account-statement rows on behalf of a named user and returns an int from the
 * implementation.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Services
{
    public interface IEstadoCuentaService
    {
        Task<int> GuardarMovimientosAsync(List<EstadoCuentaFila> filas, string usuario);
    }
}
